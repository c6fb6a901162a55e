/*
 * Exposes the plugin to the host: a list of supported server names, settings properties that write
 * the fields read by the download code, and run_plugin, which chooses the routine to run.
 * Initialize must come before run_plugin, since both routines call the stored host object. url and
 * tab should also be set first, because they feed every request and every host call. run_plugin
 * runs share_rapid for 0 and getinfo for 2; any other value does nothing.
 */
using Interfaces;
using System.Web;

namespace sharerapid
{
    public partial class sharerapid : Iplugin
    {
        public sharerapid()
        {
        }

        /// <summary>
        /// A single comma-separated string of host names with no spaces.
        /// </summary>
        public string supportedServers => "share-rapid.com,e-stahuj.cz,jirkasekyrka.com,kadzet.com,mediatack.cz,premium-rapidshare.cz,rapidshare-premium.cz,share-credit.cz,share-free.cz,share-ms.net,share-rapid.biz,share-rapid.cz,share-rapid.info,share-rapid.net,share-rapid.sk,sharerapid.net,sharerapid.org,strelci.net,universal-share.com";

        /// <summary>
        /// Stores the host that the download code reports to; until this is called, objHost is
        /// null.
        /// </summary>
        public void Initialize(Ihost Host)
        {
            objHost = Host;
        }

        public string Nick_Dvk
        {
            get
            {
                return mnick_dvk;
            }
            set
            {
                mnick_dvk = value;
            }
        }

        public bool ocr
        {
            get
            {
                return mocr;
            }
            set
            {
                mocr = value;
            }
        }
        public bool ocr_dvk
        {
            get
            {
                return mocr_dvk;
            }
            set
            {
                mocr_dvk = value;
            }
        }

        public bool ocr_manual
        {
            get
            {
                return mocr_manual;
            }
            set
            {
                mocr_manual = value;
            }
        }

        public int ocr_pokus
        {
            get
            {
                return mocrpokus;
            }
            set
            {
                mocrpokus = value;
            }
        }

        /// <summary>
        /// Account password, sent URL-encoded as pass1 in the login POST.
        /// </summary>
        public string PA_heslo
        {
            get
            {
                return mpa_heslo;
            }
            set
            {
                mpa_heslo = value;
            }
        }

        /// <summary>
        /// Account name, sent URL-encoded as login in the login POST.
        /// </summary>
        public string PA_meno
        {
            get
            {
                return mpa_meno;
            }
            set
            {
                mpa_meno = value;
            }
        }

        public string Pass_dvk
        {
            get
            {
                return mpass_dvk;
            }
            set
            {
                mpass_dvk = value;
            }
        }

        public int Points_dvk
        {
            get
            {
                return mpoints_dvk;
            }
            set
            {
                mpoints_dvk = value;
            }
        }

        public string proxy_heslo
        {
            get
            {
                return mproxy_heslo;
            }
            set
            {
                mproxy_heslo = value;
            }
        }
        public bool proxy_list_use
        {
            get
            {
                return mproxy_list;
            }
            set
            {
                mproxy_list = value;
            }
        }

        public string proxy_meno
        {
            get
            {
                return mproxy_meno;
            }
            set
            {
                mproxy_meno = value;
            }
        }
        public int proxy_port
        {
            get
            {
                return mproxy_port;
            }
            set
            {
                mproxy_port = value;
            }
        }
        public string proxy_url
        {
            get
            {
                return mproxy_url;
            }
            set
            {
                mproxy_url = value;
            }
        }
        /// <summary>
        /// When true, share_rapid routes its requests through proxy_url and proxy_port. It uses
        /// proxy_meno and proxy_heslo as credentials when a name is given.
        /// </summary>
        public bool proxy_use
        {
            get
            {
                return mproxy;
            }
            set
            {
                mproxy = value;
            }
        }

        /// <summary>
        /// The setter stores value.ToString(), so a null value throws NullReferenceException. The
        /// getter returns that string typed as object.
        /// </summary>
        public object special
        {
            get
            {
                return mspecial;
            }
            set
            {
                mspecial = value.ToString();
            }
        }

        /// <summary>
        /// Write-only; the value becomes mtab, which is passed to each host call.
        /// </summary>
        public int tab
        {
            set
            {
                mtab = value;
            }
        }

        public string url
        {
            get
            {
                return murl;
            }
            set
            {
                murl = value;
            }
        }
        /// <summary>
        /// Sent as the User-Agent header on every request of both routines.
        /// </summary>
        public string UsrAgnt
        {
            get
            {
                return mUsrAgnt;
            }
            set
            {
                mUsrAgnt = value;
            }
        }

        public void run_plugin(int plugin)
        {
            switch (plugin)
            {
                case 0:
                    {
                        share_rapid();
                        break;
                    }

                case 2:
                    {
                        getinfo();
                        break;
                    }
            }
        }

        /// <summary>
        /// Always returns false, whatever the argument.
        /// </summary>
        public bool FailedDwnlLink(object o) => false;
    }
}
