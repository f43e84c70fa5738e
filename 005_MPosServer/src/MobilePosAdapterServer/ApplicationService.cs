/*
 * Keeps one static ApplicationService and exposes its MobilePosAdapterGateway, so callers going
 * through Instance share that gateway.
 */
using MPosServer.Gateway;
using System.Net.Sockets;

namespace MobilePosAdapterServer
{
    internal sealed class ApplicationService
    {
        private static readonly ApplicationService _instance = new ApplicationService();

        private MobilePosAdapterGateway _mobilePosAdapterGateway;

        /// <summary>
        /// Each instance builds its own gateway; only the object behind Instance is shared.
        /// </summary>
        public ApplicationService()
        {
            this._mobilePosAdapterGateway = new MobilePosAdapterGateway();
        }
        internal static ApplicationService Instance
        {
            get { return _instance; }
        }

        internal MobilePosAdapterGateway MobilePosAdapterGateway
        {
            get { return _mobilePosAdapterGateway; }
        }
    }
}
