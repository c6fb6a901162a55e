// The Iplugin properties of the plug-ins that keep them as get_X/set_X methods (uploading and
// deposite, which links this file), implemented through those methods.
#if DEPOSITE
namespace deposite { public partial class deposite
#else
namespace uploading { public partial class uploading
#endif
{
    string Interfaces.Iplugin.supportedServers => get_supportedServers();
    int Interfaces.Iplugin.tab { set => set_tab(value); }
    string Interfaces.Iplugin.url { get => get_url(); set => set_url(value); }
    string Interfaces.Iplugin.UsrAgnt { get => get_UsrAgnt(); set => set_UsrAgnt(value); }
    string Interfaces.Iplugin.PA_meno { get => get_PA_meno(); set => set_PA_meno(value); }
    string Interfaces.Iplugin.PA_heslo { get => get_PA_heslo(); set => set_PA_heslo(value); }
    object Interfaces.Iplugin.special { get => get_special(); set => set_special(value); }
    bool Interfaces.Iplugin.proxy_list_use { get => get_proxy_list_use(); set => set_proxy_list_use(value); }
    bool Interfaces.Iplugin.proxy_use { get => get_proxy_use(); set => set_proxy_use(value); }
    string Interfaces.Iplugin.proxy_url { get => get_proxy_url(); set => set_proxy_url(value); }
    int Interfaces.Iplugin.proxy_port { get => get_proxy_port(); set => set_proxy_port(value); }
    string Interfaces.Iplugin.proxy_meno { get => get_proxy_meno(); set => set_proxy_meno(value); }
    string Interfaces.Iplugin.proxy_heslo { get => get_proxy_heslo(); set => set_proxy_heslo(value); }
    bool Interfaces.Iplugin.ocr_dvk { get => get_ocr_dvk(); set => set_ocr_dvk(value); }
    bool Interfaces.Iplugin.ocr { get => get_ocr(); set => set_ocr(value); }
    bool Interfaces.Iplugin.ocr_manual { get => get_ocr_manual(); set => set_ocr_manual(value); }
    int Interfaces.Iplugin.ocr_pokus { get => get_ocr_pokus(); set => set_ocr_pokus(value); }
    string Interfaces.Iplugin.Nick_Dvk { get => get_Nick_Dvk(); set => set_Nick_Dvk(value); }
    string Interfaces.Iplugin.Pass_dvk { get => get_Pass_dvk(); set => set_Pass_dvk(value); }
    int Interfaces.Iplugin.Points_dvk { get => get_Points_dvk(); set => set_Points_dvk(value); }
} }
