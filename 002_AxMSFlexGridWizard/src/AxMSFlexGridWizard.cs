/*
 * Hosts a COM control, identified by its class id, on a Windows Forms surface. AxHost loads the
 * control, AttachInterfaces binds its _SubWizard interface to ocx, and the three public methods
 * forward to that interface. CreateSink connects an AxSubWizardEventMulticaster to the control's
 * __SubWizard event interface through a connection-point cookie, which DetachSink later
 * disconnects.
 */
using MSFlexGridWizard;
using VBA;
namespace AxMSFlexGridWizard {
    [System.Windows.Forms.AxHost.ClsidAttribute("{bec6191b-e6c4-11d1-be7d-c63815000000}")]
    [System.ComponentModel.DesignTimeVisible(true)]
    public class AxSubWizard : System.Windows.Forms.AxHost {
        private MSFlexGridWizard._SubWizard ocx;
        private AxSubWizardEventMulticaster eventMulticaster;
        private System.Windows.Forms.AxHost.ConnectionPointCookie cookie;
        public AxSubWizard() : base("bec6191b-e6c4-11d1-be7d-c63815000000") {
        }
        public virtual void DoSort() {
            // ocx stays null until AttachInterfaces binds it, so a call made before that raises
            // InvalidActiveXStateException rather than a NullReferenceException.
            if ((ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("DoSort", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.DoSort();
        }
        public virtual void DisplayError(ref VBA.ErrObject oError) {
            if ((ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("DisplayError", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            // oError is passed by ref, so any value the control writes back replaces the caller's
            // variable; nIndex below is passed the same way.
            ocx.DisplayError(ref oError);
        }
        public virtual void IncompleteData(ref short nIndex) {
            if ((ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("IncompleteData", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.IncompleteData(ref nIndex);
        }
        protected override void CreateSink() {
            try {
                this.eventMulticaster = new AxMSFlexGridWizard.AxSubWizardEventMulticaster(this);
                this.cookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(this.ocx, this.eventMulticaster, typeof(MSFlexGridWizard.__SubWizard));
            }
            catch (System.Exception) {
            }
        }
        protected override void DetachSink() {
            try {
                // If CreateSink failed, cookie is null, and the exception from this call is caught
                // and ignored, as are disconnect failures.
                this.cookie.Disconnect();
            }
            catch (System.Exception) {
            }
        }
        protected override void AttachInterfaces() {
            try {
                // If the cast fails, the exception is swallowed and ocx stays null.
                this.ocx = ((MSFlexGridWizard._SubWizard)(this.GetOcx()));
            }
            catch (System.Exception) {
            }
        }
    }
    public class AxSubWizardEventMulticaster : MSFlexGridWizard.__SubWizard {
        private AxSubWizard parent;
        /// <summary>
        /// Stores the owning host that CreateSink passes in.
        /// </summary>
        public AxSubWizardEventMulticaster(AxSubWizard parent) {
            this.parent = parent;
        }
    }
}
