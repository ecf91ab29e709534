namespace Garvavia.Strings {
    

    /// <summary>
    ///   Loads all strings for the library
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Garvavia.GUI.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Bad Destination.
        /// </summary>
        internal static string BadDestinationMessage {
            get {
                return ResourceManager.GetString("BadDestinationMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Bad Header.
        /// </summary>
        internal static string BadHeaderMessage {
            get {
                return ResourceManager.GetString("BadHeaderMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Bad Option.
        /// </summary>
        internal static string BadOptionMessage {
            get {
                return ResourceManager.GetString("BadOptionMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Bad Route.
        /// </summary>
        internal static string BadRouteMessage {
            get {
                return ResourceManager.GetString("BadRouteMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized resource of type System.Drawing.Bitmap.
        /// </summary>
        internal static System.Drawing.Bitmap CheckMark {
            get {
                object obj = ResourceManager.GetObject("CheckMark", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Destination Host Unreachable.
        /// </summary>
        internal static string DestinationHostUnreachableMessage {
            get {
                return ResourceManager.GetString("DestinationHostUnreachableMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Destination Network Unreachable.
        /// </summary>
        internal static string DestinationNetworkUnreachableMessage {
            get {
                return ResourceManager.GetString("DestinationNetworkUnreachableMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Destination or Protocol Unreachable.
        /// </summary>
        internal static string DestinationOrProtocolUnreachableMessage {
            get {
                return ResourceManager.GetString("DestinationOrProtocolUnreachableMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Destination Port Unreachable.
        /// </summary>
        internal static string DestinationPortUnreachableMessage {
            get {
                return ResourceManager.GetString("DestinationPortUnreachableMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Destination Scope Mismatch.
        /// </summary>
        internal static string DestinationScopeMismatchMessage {
            get {
                return ResourceManager.GetString("DestinationScopeMismatchMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Destination Unreachable.
        /// </summary>
        internal static string DestinationUnreachableMessage {
            get {
                return ResourceManager.GetString("DestinationUnreachableMessage", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to File Found.
        /// </summary>
        internal static string FileFoundSuccessMessage {
            get {
                return ResourceManager.GetString("FileFoundSuccessMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Hardware Error.
        /// </summary>
        internal static string HardwareErrorMessage {
            get {
                return ResourceManager.GetString("HardwareErrorMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to ICMP Error.
        /// </summary>
        internal static string ICMPErrorMessage {
            get {
                return ResourceManager.GetString("ICMPErrorMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized resource of type System.Drawing.Bitmap.
        /// </summary>
        internal static System.Drawing.Bitmap Loading {
            get {
                object obj = ResourceManager.GetObject("Loading", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to No Resources.
        /// </summary>
        internal static string NoResourcesMessage {
            get {
                return ResourceManager.GetString("NoResourcesMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Packet Too Big.
        /// </summary>
        internal static string PacketTooBigMessage {
            get {
                return ResourceManager.GetString("PacketTooBigMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Parameter Problem.
        /// </summary>
        internal static string ParameterProblemMessage {
            get {
                return ResourceManager.GetString("ParameterProblemMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Ping Success.
        /// </summary>
        internal static string PingSuccessMessage {
            get {
                return ResourceManager.GetString("PingSuccessMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Source Quench.
        /// </summary>
        internal static string SourceQuenchMessage {
            get {
                return ResourceManager.GetString("SourceQuenchMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Timed Out.
        /// </summary>
        internal static string TimedOutMessage {
            get {
                return ResourceManager.GetString("TimedOutMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Time Exceeded.
        /// </summary>
        internal static string TimeExceededMessage {
            get {
                return ResourceManager.GetString("TimeExceededMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to TTL Expired.
        /// </summary>
        internal static string TTLExpiredMessage {
            get {
                return ResourceManager.GetString("TTLExpiredMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to TTL Reassembly Time.
        /// </summary>
        internal static string TTLReassemblyTimeMessage {
            get {
                return ResourceManager.GetString("TTLReassemblyTimeMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Unknown.
        /// </summary>
        internal static string UnknownMessage {
            get {
                return ResourceManager.GetString("UnknownMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Unrecognized Next Header.
        /// </summary>
        internal static string UnrecognizedNextHeaderMessage {
            get {
                return ResourceManager.GetString("UnrecognizedNextHeaderMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Waiting for File System.
        /// </summary>
        internal static string WaitingForFileSystemMessage {
            get {
                return ResourceManager.GetString("WaitingForFileSystemMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Waiting for Ping.
        /// </summary>
        internal static string WaitingForPingMessage {
            get {
                return ResourceManager.GetString("WaitingForPingMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized resource of type System.Drawing.Bitmap.
        /// </summary>
        internal static System.Drawing.Bitmap Warning {
            get {
                object obj = ResourceManager.GetObject("Warning", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to  The HTTP request has been accepted but the processing has not been completed..
        /// </summary>
        internal static string WebAcceptedMessage {
            get {
                return ResourceManager.GetString("WebAcceptedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Ambiguous Or Multiple Choices.
        /// </summary>
        internal static string WebAmbiguousOrMultipleChoicesMessage {
            get {
                return ResourceManager.GetString("WebAmbiguousOrMultipleChoicesMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Bad Gateway.
        /// </summary>
        internal static string WebBadGatewayMessage {
            get {
                return ResourceManager.GetString("WebBadGatewayMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Bad Request.
        /// </summary>
        internal static string WebBadRequestMessage {
            get {
                return ResourceManager.GetString("WebBadRequestMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Conflict.
        /// </summary>
        internal static string WebConflictMessage {
            get {
                return ResourceManager.GetString("WebConflictMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Continue.
        /// </summary>
        internal static string WebContinueMessage {
            get {
                return ResourceManager.GetString("WebContinueMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Created.
        /// </summary>
        internal static string WebCreatedMessage {
            get {
                return ResourceManager.GetString("WebCreatedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Expectation Failed.
        /// </summary>
        internal static string WebExpectationFailedMessage {
            get {
                return ResourceManager.GetString("WebExpectationFailedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Forbidden.
        /// </summary>
        internal static string WebForbiddenMessage {
            get {
                return ResourceManager.GetString("WebForbiddenMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Found Or Redirect.
        /// </summary>
        internal static string WebFoundOrRedirectMessage {
            get {
                return ResourceManager.GetString("WebFoundOrRedirectMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Gateway Timeout.
        /// </summary>
        internal static string WebGatewayTimeoutMessage {
            get {
                return ResourceManager.GetString("WebGatewayTimeoutMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Gone.
        /// </summary>
        internal static string WebGoneMessage {
            get {
                return ResourceManager.GetString("WebGoneMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Http Version Not supported.
        /// </summary>
        internal static string WebHttpWersionNotsupportedMessage {
            get {
                return ResourceManager.GetString("WebHttpWersionNotsupportedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Internal Server Error.
        /// </summary>
        internal static string WebInternalServerErrorMessage {
            get {
                return ResourceManager.GetString("WebInternalServerErrorMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Length Required.
        /// </summary>
        internal static string WebLengthRequiredMessage {
            get {
                return ResourceManager.GetString("WebLengthRequiredMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Method Not Allowed.
        /// </summary>
        internal static string WebMethodNotAllowedMessage {
            get {
                return ResourceManager.GetString("WebMethodNotAllowedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Moved Or Moved Permanently.
        /// </summary>
        internal static string WebMovedOrMovedPermanentlyMoMessage {
            get {
                return ResourceManager.GetString("WebMovedOrMovedPermanentlyMoMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to No Content.
        /// </summary>
        internal static string WebNoContentMessage {
            get {
                return ResourceManager.GetString("WebNoContentMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Non Authoritative Information.
        /// </summary>
        internal static string WebNonAuthoritativeInformationMessage {
            get {
                return ResourceManager.GetString("WebNonAuthoritativeInformationMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Not Acceptable.
        /// </summary>
        internal static string WebNotAcceptableMessage {
            get {
                return ResourceManager.GetString("WebNotAcceptableMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Not Found.
        /// </summary>
        internal static string WebNotFoundMessage {
            get {
                return ResourceManager.GetString("WebNotFoundMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Not Implemented.
        /// </summary>
        internal static string WebNotImplementedMessage {
            get {
                return ResourceManager.GetString("WebNotImplementedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Not Modified.
        /// </summary>
        internal static string WebNotModifiedMessage {
            get {
                return ResourceManager.GetString("WebNotModifiedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Partial Content.
        /// </summary>
        internal static string WebPartialContentMessage {
            get {
                return ResourceManager.GetString("WebPartialContentMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Payment Required.
        /// </summary>
        internal static string WebPaymentRequiredMessage {
            get {
                return ResourceManager.GetString("WebPaymentRequiredMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Precondition Failed.
        /// </summary>
        internal static string WebPreconditionFailedMessage {
            get {
                return ResourceManager.GetString("WebPreconditionFailedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Procy Authentication Required.
        /// </summary>
        internal static string WebProcyAuthenticationRequiredMessage {
            get {
                return ResourceManager.GetString("WebProcyAuthenticationRequiredMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Redirect Keep Verb Or Temporary Redirect.
        /// </summary>
        internal static string WebRedirectKeepVerbOrTemporaryRedirectMessage {
            get {
                return ResourceManager.GetString("WebRedirectKeepVerbOrTemporaryRedirectMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Redirect Method Or See Other.
        /// </summary>
        internal static string WebredirectMethodOrSeeOtherMessage {
            get {
                return ResourceManager.GetString("WebredirectMethodOrSeeOtherMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Requested Range Not Satisfiable.
        /// </summary>
        internal static string WebRequestedRangeNotSatisfiableMessage {
            get {
                return ResourceManager.GetString("WebRequestedRangeNotSatisfiableMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Request Entity Too Large.
        /// </summary>
        internal static string WebRequestEntityTooLargeMessage {
            get {
                return ResourceManager.GetString("WebRequestEntityTooLargeMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Request Timeout.
        /// </summary>
        internal static string WebRequestTimeoutMessage {
            get {
                return ResourceManager.GetString("WebRequestTimeoutMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Request URI Too Long.
        /// </summary>
        internal static string WebRequestUriTooLongMessage {
            get {
                return ResourceManager.GetString("WebRequestUriTooLongMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to  Reset Content.
        /// </summary>
        internal static string WebResetContentMessage {
            get {
                return ResourceManager.GetString("WebResetContentMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Service Unavailable.
        /// </summary>
        internal static string WebServiceUnavailableMessage {
            get {
                return ResourceManager.GetString("WebServiceUnavailableMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Success.
        /// </summary>
        internal static string WebSuccessMessage {
            get {
                return ResourceManager.GetString("WebSuccessMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Switching Protocols.
        /// </summary>
        internal static string WebSwitchingProtocolsMessage {
            get {
                return ResourceManager.GetString("WebSwitchingProtocolsMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Unathourized.
        /// </summary>
        internal static string WebUnathourizedMessage {
            get {
                return ResourceManager.GetString("WebUnathourizedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Unsupported Media Type.
        /// </summary>
        internal static string WebUnsupportedMediaTypeMessage {
            get {
                return ResourceManager.GetString("WebUnsupportedMediaTypeMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Unused.
        /// </summary>
        internal static string WebUnusedMessage {
            get {
                return ResourceManager.GetString("WebUnusedMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Use Proxy.
        /// </summary>
        internal static string WebUseProxyMessage {
            get {
                return ResourceManager.GetString("WebUseProxyMessage", resourceCulture);
            }
        }
    }
}
