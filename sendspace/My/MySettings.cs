namespace sendspace.My
{
    internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase
    {
        internal static MySettings Default { get; } = (MySettings)Synchronized(new MySettings());
    }
}
