/*
 * Acts as a SOAP client for a remote service with one operation, FechaServidor, which takes no
 * arguments and returns a string. Callers can block on FechaServidor, or they can start
 * FechaServidorAsync and receive the string through the FechaServidorCompleted event. The endpoint
 * URL is read from application settings when the object is built. The Url and
 * UseDefaultCredentials overrides share one flag. Through it, a localhost endpoint on port 1024 or
 * higher gets default credentials automatically, and moving to a non-local endpoint drops them
 * unless the caller chose them explicitly.
 */
namespace ActivacionesBRARAVAN.WSServiciosBraravan {
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    [global::System.Web.Services.WebServiceBindingAttribute(Name="ServiciosBraravanSoap", Namespace="http://www.servicios-licencias.example/WSServiciosBraravan/")]
    public class ServiciosBraravan : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        /// <summary>
        /// Completion callback, created on the first asynchronous call and reused afterwards, so
        /// every FechaServidorAsync call ends in OnFechaServidorOperationCompleted.
        /// </summary>
        private System.Threading.SendOrPostCallback FechaServidorOperationCompleted;
        
        /// <summary>
        /// Becomes true once the caller sets credentials or the starting URL is not local. While it
        /// is false, the Url setter may switch default credentials off when the endpoint leaves
        /// localhost.
        /// </summary>
        private bool useDefaultCredentialsSetExplicitly;
        
        /// <remarks/>
        public ServiciosBraravan() {
            this.Url = global::ActivacionesBRARAVAN.Properties.Settings.Default.ActivacionesBRARAVAN_WSServiciosBraravan_ServiciosBraravan;
            // A local endpoint gets default credentials, but the flag stays false because that
            // choice was automatic and not the caller's.
            if ((this.IsLocalFileSystemWebService(this.Url) == true)) {
                this.UseDefaultCredentials = true;
                this.useDefaultCredentialsSetExplicitly = false;
            }
            else {
                // For a non-local endpoint the credential setting keeps the base class value and
                // counts as explicit, so later Url changes never touch it.
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }
        
        public new string Url {
            get {
                return base.Url;
            }
            set {
                // Credentials are removed only when three things hold: the current URL is local,
                // they were enabled automatically, and the new URL is not local. For example,
                // moving from localhost:8080 to a remote host turns them off, while moving from
                // localhost:8080 to localhost:9090 keeps them.
                if ((((this.IsLocalFileSystemWebService(base.Url) == true) 
                            && (this.useDefaultCredentialsSetExplicitly == false)) 
                            && (this.IsLocalFileSystemWebService(value) == false))) {
                    // This writes through base so the explicit flag stays false. Going through the
                    // override would mark the choice as the caller's.
                    base.UseDefaultCredentials = false;
                }
                base.Url = value;
            }
        }
        
        public new bool UseDefaultCredentials {
            get {
                return base.UseDefaultCredentials;
            }
            set {
                base.UseDefaultCredentials = value;
                // Any assignment through this property counts as explicit and stops the Url setter
                // from changing credentials afterwards.
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }
        
        /// <remarks/>
        public event FechaServidorCompletedEventHandler FechaServidorCompleted;
        
        /// <remarks/>
        [global::System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.servicios-licencias.example/WSServiciosBraravan/FechaServidor", RequestNamespace="http://www.servicios-licencias.example/WSServiciosBraravan/", ResponseNamespace="http://www.servicios-licencias.example/WSServiciosBraravan/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string FechaServidor() {
            // Blocks until the response arrives. The first element of the response array is the
            // returned string.
            object[] results = this.Invoke("FechaServidor", new object[0]);
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void FechaServidorAsync() {
            // With no user state, handlers see null in UserState.
            this.FechaServidorAsync(null);
        }
        
        /// <remarks/>
        public void FechaServidorAsync(object userState) {
            if ((this.FechaServidorOperationCompleted == null)) {
                this.FechaServidorOperationCompleted = new System.Threading.SendOrPostCallback(this.OnFechaServidorOperationCompleted);
            }
            // The userState passed here is also the token that CancelAsync uses to find this call.
            this.InvokeAsync("FechaServidor", new object[0], this.FechaServidorOperationCompleted, userState);
        }
        
        private void OnFechaServidorOperationCompleted(object arg) {
            // The event is raised only when a handler is subscribed, and otherwise the result is
            // dropped. The argument is the InvokeCompletedEventArgs that the base class hands to
            // the callback.
            if ((this.FechaServidorCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.FechaServidorCompleted(this, new FechaServidorCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        public new void CancelAsync(object userState) {
            // Cancels the pending asynchronous call that was started with the same userState.
            base.CancelAsync(userState);
        }
        
        private bool IsLocalFileSystemWebService(string url) {
            if (((url == null) 
                        || (url == string.Empty))) {
                return false;
            }
            // A non-empty URL must be an absolute URI, because the Uri constructor throws
            // otherwise.
            System.Uri wsUri = new System.Uri(url);
            if (((wsUri.Port >= 1024) 
                        && (string.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) == 0))) {
                return true;
            }
            return false;
        }
    }
    
    /// <remarks/>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void FechaServidorCompletedEventHandler(object sender, FechaServidorCompletedEventArgs e);
    
    /// <remarks/>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public class FechaServidorCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        /// <summary>
        /// Response values from the completed call. The string result is at index 0.
        /// </summary>
        private object[] results;
        
        internal FechaServidorCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        /// <remarks/>
        public string Result {
            get {
                // Rethrows the stored error, or a cancellation exception, before reading the
                // results, so Result is usable only after a successful call.
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[0]));
            }
        }
    }
}
