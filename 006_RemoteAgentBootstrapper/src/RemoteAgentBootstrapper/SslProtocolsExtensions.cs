/*
 * Exposes the TLS 1.1 and TLS 1.2 SslProtocols values as named constants.
 */
using System.Security.Authentication;

namespace RemoteAgentBootstrapper
{
    public static class SslProtocolsExtensions
    {
        public const SslProtocols Tls11 = SslProtocols.Tls11;
        public const SslProtocols Tls12 = SslProtocols.Tls12;
    }
}
