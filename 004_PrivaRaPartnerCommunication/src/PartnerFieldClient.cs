/*
 * Calls the partner field service over net.tcp through a WCF channel that normally lasts for a
 * single call. The constructor builds the endpoint address and a first channel. Each public method
 * opens the channel if needed, forwards the request to the proxy, and in finally hands the channel
 * to _Check_Closed, which closes it and clears the reference so the next call rebuilds channel and
 * factory through _Setup_Channel. On a failed call the channel is aborted and rebuilt before the
 * exception is rethrown. ReaderQuotaExtension is added to each factory to raise the serializer's
 * object graph limit.
 */
using System.ServiceModel;
using System.ServiceModel.Description;
using System.ServiceModel.Channels;

namespace PrivaRa.PartnerCommunication
{
    public class PartnerFieldClient : IFieldService
    {
        /// <summary>
        /// _proxy and _channel are the same object seen through two interfaces; _channel is set to
        /// null after a call and rebuilt on demand.
        /// </summary>
        IFieldService _proxy;
        IClientChannel _channel;
        /// <summary>
        /// Kept so that the factory behind the previous channel can be aborted when a new one
        /// replaces it.
        /// </summary>
        ChannelFactory<IFieldService> _channel_factory;
        string _service_uri;

        public PartnerFieldClient(string ServiceURI)
        {
            string uri = ServiceURI;
            // Trailing slashes are stripped before the fixed path is appended, so a URI ending in
            // "//" still gets a single separator before PartnerFieldService; the whitespace trim
            // runs only when the URI ended with a slash.
            if (uri.EndsWith("/"))
            {
                uri = uri.TrimEnd('/');
                uri = uri.Trim();
            }
            _service_uri = uri + "/PartnerFieldService";
            _Setup_Channel();
        }

        /// <summary>
        /// Same pattern as the other four operations: open, forward, and on any exception abort and
        /// rebuild the channel before rethrowing; the finally block runs on both paths.
        /// </summary>
        public GetXMLForPartnerRes GetFieldListForPartner(GetPartnerFieldListReq req)
        {
            try
            {
                _Check_Open();
                return _proxy.GetFieldListForPartner(req);
            }
            catch
            {
                _Tidy_Up();
                throw;
            }
            finally
            {
                _Check_Closed();
            }

        }


        public GetXMLForPartnerRes GetFieldsForPartner(GetFieldsForPartnerReq req)
        {
            try
            {
                _Check_Open();
                return _proxy.GetFieldsForPartner(req);
            }
            catch
            {
                _Tidy_Up();
                throw;
            }
            finally
            {
                _Check_Closed();
            }

        }

        public GetXMLForPartnerRes GetDeltasForPartner(GetDeltasForPartnerReq req)
        {
            try
            {
                _Check_Open();
                return _proxy.GetDeltasForPartner(req);
            }
            catch
            {
                _Tidy_Up();
                throw;
            }
            finally
            {
                _Check_Closed();
            }

        }

        // Note that this is the name of the new IPhoto Request. It has no distinguishing Param
        // types, so to not break backwards compatibility, this name was switched.
        public GetXMLForPartnerRes GetPhotoDeltasForPartner(GetDeltasForPartnerReq req)
        {
            try
            {
                _Check_Open();
                return _proxy.GetPhotoDeltasForPartner(req);
            }
            catch
            {
                _Tidy_Up();
                throw;
            }
            finally
            {
                _Check_Closed();
            }
        }

        public string TestService(string TestString)
        {
            try
            {
                _Check_Open();
                return _proxy.TestService(TestString);
            }
            catch
            {
                _Tidy_Up();
                throw;
            }
            finally
            {
                _Check_Closed();
            }

        }

        /// <summary>
        /// Uses SecurityMode.None, raises message, buffer, string and array quotas to about
        /// int.MaxValue, caps depth at 32 and bytes per read at 4096, then creates a new factory
        /// carrying ReaderQuotaExtension and a proxy from it.
        /// </summary>
        void _Setup_Channel()
        {
            EndpointAddress endpoint = new EndpointAddress(_service_uri);
            NetTcpBinding binding = new NetTcpBinding(SecurityMode.None);
            binding.MaxBufferPoolSize = int.MaxValue;
            binding.MaxReceivedMessageSize = int.MaxValue;
            binding.MaxBufferSize = int.MaxValue;
            binding.ReaderQuotas.MaxStringContentLength = 2147483646;
            binding.ReaderQuotas.MaxDepth = 32;
            binding.ReaderQuotas.MaxArrayLength = 2147483646;
            binding.ReaderQuotas.MaxBytesPerRead = 4096;

            ChannelFactory<IFieldService> channelFactory = new ChannelFactory<IFieldService>(binding, endpoint);
            channelFactory.Endpoint.Behaviors.Add(new ReaderQuotaExtension());
            // CreateChannel returns an unopened proxy; _Check_Open opens it on first use.
            _proxy = channelFactory.CreateChannel(); 

            // The proxy also implements IClientChannel, which exposes State, Open, Close and
            // Abort.
            _channel = (IClientChannel)_proxy;
            // The channel made before, and so its factory, is closed or aborted by now.
            if (_channel_factory != null)
            {
                _channel_factory.Abort();
            }
            _channel_factory = channelFactory;
        }

        /// <summary>
        /// Abort is used rather than Close because a channel that failed may be Faulted, where
        /// Close would throw; a fresh channel and factory then replace it.
        /// </summary>
        void _Tidy_Up()
        {
            _channel.Abort();
            _Setup_Channel();
        }

        /// <summary>
        /// Rebuilds the channel when an earlier call cleared it, then opens it unless it is already
        /// Opened.
        /// </summary>
        void _Check_Open()
        {
            if (_channel == null)
            {
                _Setup_Channel();
            }
            if (_channel.State != CommunicationState.Opened)
            {
                _channel.Open();
            }

        }

        /// <summary>
        /// Tries a graceful Close and falls back to Abort if Close throws, so Close failures do not
        /// escape the callers' finally blocks; either way _channel is nulled.
        /// </summary>
        void _Check_Closed()
        {
            if (_channel.State != CommunicationState.Closed)
            {
                try
                {
                    _channel.Close();
                    _channel = null;
                }
                catch
                {
                    _channel.Abort();
                    _channel = null;
                }
                
            }

        }
    }


    /// <summary>
    /// Raises MaxItemsInObjectGraph on the data contract serializer of each operation that has one,
    /// on both the client and the dispatch side; validation and binding parameters are left
    /// unchanged.
    /// </summary>
    public class ReaderQuotaExtension : IEndpointBehavior
    {
        public void Validate(ServiceEndpoint endpoint)
        {

        }

        public void AddBindingParameters(ServiceEndpoint endpoint, BindingParameterCollection bindingParameters)
        {

        }

        public void ApplyDispatchBehavior(ServiceEndpoint endpoint, System.ServiceModel.Dispatcher.EndpointDispatcher endpointDispatcher)
        {
            ModifyDataContractSerializerBehavior(endpoint);
        }

        public void ApplyClientBehavior(ServiceEndpoint endpoint, System.ServiceModel.Dispatcher.ClientRuntime clientRuntime)
        {
            ModifyDataContractSerializerBehavior(endpoint);
        }

        private static void ModifyDataContractSerializerBehavior(ServiceEndpoint endpoint)
        {
            foreach (OperationDescription op in endpoint.Contract.Operations)
            {
                DataContractSerializerOperationBehavior dataContractBehavior =
                op.Behaviors.Find<DataContractSerializerOperationBehavior>();
                // Mono's operations carry no such behaviour.
                if (dataContractBehavior != null)
                    dataContractBehavior.MaxItemsInObjectGraph = int.MaxValue;
            }
        }
    }

}
