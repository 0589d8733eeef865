/*
 * Settings Sender uses to build a named FirebaseApp: its name, credential JSON and an optional
 * proxy login.
 */
namespace FcmV1
{
    public interface IFcmHelper
    {
        string InstanceName { get; }
        string Credential { get; }
        string Domain { get; }
        string User { get; }
        string Password { get; }
        string ProxyUri { get; }
        bool IsProxyConfigured { get; }
    }
}
