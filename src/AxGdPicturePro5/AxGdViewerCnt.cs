/*
 * Hosts the GdViewerCnt ActiveX viewer in Windows Forms and exposes the COM control's events as
 * .NET events. When AxHost connects to the ActiveX object, it calls CreateSink. CreateSink builds
 * an AxGdViewerCntEventMulticaster around this control and registers it with the OCX's connection
 * point for the __GdViewerCnt event interface, and the returned cookie holds that registration.
 * Each event has one internal RaiseOn method. These methods are the only way to fire the events
 * from outside the class, and each passes on the sender and arguments it receives unchanged. The
 * typed delegates at the end of the namespace give the events that carry data their argument
 * classes.
 */
namespace AxGdPicturePro5 {
    using System;
    using System.Windows.Forms;

    /// <summary>
    /// Control que hospeda el visor ActiveX GdViewerCnt: vuelve a lanzar cada evento del control COM como
    /// evento .NET con este control como remitente (al estilo de aximp).
    /// </summary>
    [System.Windows.Forms.AxHost.ClsidAttribute("{0c5e2b7a-91d4-4a3f-8e62-7b1f4c2d6a35}")]
    [System.ComponentModel.DesignTimeVisibleAttribute(true)]
    public class AxGdViewerCnt : System.Windows.Forms.AxHost {

        /// <summary>
        /// Sink that receives the COM control's event calls. It is created in CreateSink with a
        /// reference to this control and stays null until then, or if its construction throws.
        /// </summary>
        private AxGdViewerCntEventMulticaster eventMulticaster;

        /// <summary>
        /// Keeps the OCX's __GdViewerCnt connection point advised to eventMulticaster. It stays
        /// null if CreateSink fails, and then no COM events reach this control.
        /// </summary>
        private System.Windows.Forms.AxHost.ConnectionPointCookie cookie;

        /// <summary>
        /// Passes the same CLSID as the ClsidAttribute on the class; AxHost uses this string to
        /// create the ActiveX object.
        /// </summary>
        public AxGdViewerCnt() : base("0c5e2b7a-91d4-4a3f-8e62-7b1f4c2d6a35") {
        }

        /// <summary>
        /// Events declared with System.EventHandler match the __GdViewerCnt events that take no
        /// parameters. The others use the typed delegates declared after this class.
        /// </summary>
        public event __GdViewerCnt_DataReceivedEventHandler DataReceived;

        public event System.EventHandler ZoomChange;

        public event System.EventHandler BeforeZoomChange;

        public event System.EventHandler ScrollControl;

        public event __GdViewerCnt_RotationEventHandler Rotation;

        public event System.EventHandler PageChange;

        public event __GdViewerCnt_FileDropEventHandler FileDrop;

        public event __GdViewerCnt_FilesDropEventHandler FilesDrop;

        public event System.EventHandler PictureChange;

        public event System.EventHandler PictureChanged;

        public event System.EventHandler Display;

        public event __GdViewerCnt_KeyPressControlEventHandler KeyPressControl;

        public event __GdViewerCnt_KeyUpControlEventHandler KeyUpControl;

        public event __GdViewerCnt_KeyDownControlEventHandler KeyDownControl;

        public event __GdViewerCnt_MouseMoveControlEventHandler MouseMoveControl;

        public event System.EventHandler ClickControl;

        public event __GdViewerCnt_ClickMenuEventHandler ClickMenu;

        public event System.EventHandler DblClickControl;

        public event __GdViewerCnt_MouseDownControlEventHandler MouseDownControl;

        public event __GdViewerCnt_MouseUpControlEventHandler MouseUpControl;

        public event System.EventHandler ResizeControl;

        public event System.EventHandler PaintControl;

        /// <summary>
        /// AxHost calls this when it connects to the ActiveX object. Any exception is swallowed,
        /// whether it comes from building the multicaster, from GetOcx or from the connection-point
        /// lookup. In that case the control still loads, but none of its events ever fire. The
        /// multicaster must exist before the cookie, because the cookie advises it as the sink.
        /// </summary>
        protected override void CreateSink() {
            try {
                this.eventMulticaster = new AxGdViewerCntEventMulticaster(this);
                // typeof(__GdViewerCnt) picks which connection point of the OCX is advised. The
                // sink must implement that interface, or the cookie constructor throws and the
                // catch below hides it.
                this.cookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(this.GetOcx(), this.eventMulticaster, typeof(GdPicturePro5.__GdViewerCnt));
            }
            catch (System.Exception) {
            }
        }

        /// <summary>
        /// Each RaiseOn method follows this pattern. With no subscribers, the null check makes the
        /// call a no-op. The sender is forwarded as given rather than replaced by this control.
        /// </summary>
        internal void RaiseOnDataReceived(object sender, __GdViewerCnt_DataReceivedEvent e) {
            if ((this.DataReceived != null)) {
                this.DataReceived(sender, e);
            }
        }

        internal void RaiseOnZoomChange(object sender, System.EventArgs e) {
            if ((this.ZoomChange != null)) {
                this.ZoomChange(sender, e);
            }
        }

        internal void RaiseOnBeforeZoomChange(object sender, System.EventArgs e) {
            if ((this.BeforeZoomChange != null)) {
                this.BeforeZoomChange(sender, e);
            }
        }

        internal void RaiseOnScrollControl(object sender, System.EventArgs e) {
            if ((this.ScrollControl != null)) {
                this.ScrollControl(sender, e);
            }
        }

        internal void RaiseOnRotation(object sender, __GdViewerCnt_RotationEvent e) {
            if ((this.Rotation != null)) {
                this.Rotation(sender, e);
            }
        }

        internal void RaiseOnPageChange(object sender, System.EventArgs e) {
            if ((this.PageChange != null)) {
                this.PageChange(sender, e);
            }
        }

        internal void RaiseOnFileDrop(object sender, __GdViewerCnt_FileDropEvent e) {
            if ((this.FileDrop != null)) {
                this.FileDrop(sender, e);
            }
        }

        internal void RaiseOnFilesDrop(object sender, __GdViewerCnt_FilesDropEvent e) {
            if ((this.FilesDrop != null)) {
                this.FilesDrop(sender, e);
            }
        }

        internal void RaiseOnPictureChange(object sender, System.EventArgs e) {
            if ((this.PictureChange != null)) {
                this.PictureChange(sender, e);
            }
        }

        internal void RaiseOnPictureChanged(object sender, System.EventArgs e) {
            if ((this.PictureChanged != null)) {
                this.PictureChanged(sender, e);
            }
        }

        internal void RaiseOnDisplay(object sender, System.EventArgs e) {
            if ((this.Display != null)) {
                this.Display(sender, e);
            }
        }

        internal void RaiseOnKeyPressControl(object sender, __GdViewerCnt_KeyPressControlEvent e) {
            if ((this.KeyPressControl != null)) {
                this.KeyPressControl(sender, e);
            }
        }

        internal void RaiseOnKeyUpControl(object sender, __GdViewerCnt_KeyUpControlEvent e) {
            if ((this.KeyUpControl != null)) {
                this.KeyUpControl(sender, e);
            }
        }

        internal void RaiseOnKeyDownControl(object sender, __GdViewerCnt_KeyDownControlEvent e) {
            if ((this.KeyDownControl != null)) {
                this.KeyDownControl(sender, e);
            }
        }

        internal void RaiseOnMouseMoveControl(object sender, __GdViewerCnt_MouseMoveControlEvent e) {
            if ((this.MouseMoveControl != null)) {
                this.MouseMoveControl(sender, e);
            }
        }

        internal void RaiseOnClickControl(object sender, System.EventArgs e) {
            if ((this.ClickControl != null)) {
                this.ClickControl(sender, e);
            }
        }

        internal void RaiseOnClickMenu(object sender, __GdViewerCnt_ClickMenuEvent e) {
            if ((this.ClickMenu != null)) {
                this.ClickMenu(sender, e);
            }
        }

        internal void RaiseOnDblClickControl(object sender, System.EventArgs e) {
            if ((this.DblClickControl != null)) {
                this.DblClickControl(sender, e);
            }
        }

        internal void RaiseOnMouseDownControl(object sender, __GdViewerCnt_MouseDownControlEvent e) {
            if ((this.MouseDownControl != null)) {
                this.MouseDownControl(sender, e);
            }
        }

        internal void RaiseOnMouseUpControl(object sender, __GdViewerCnt_MouseUpControlEvent e) {
            if ((this.MouseUpControl != null)) {
                this.MouseUpControl(sender, e);
            }
        }

        internal void RaiseOnResizeControl(object sender, System.EventArgs e) {
            if ((this.ResizeControl != null)) {
                this.ResizeControl(sender, e);
            }
        }

        internal void RaiseOnPaintControl(object sender, System.EventArgs e) {
            if ((this.PaintControl != null)) {
                this.PaintControl(sender, e);
            }
        }
    }

    /// <summary>
    /// Typed delegates for the events that carry data. Each one pairs the sender with an argument
    /// class named after the __GdViewerCnt event it stands for.
    /// </summary>
    public delegate void __GdViewerCnt_DataReceivedEventHandler(object sender, __GdViewerCnt_DataReceivedEvent e);

    public delegate void __GdViewerCnt_RotationEventHandler(object sender, __GdViewerCnt_RotationEvent e);

    public delegate void __GdViewerCnt_FileDropEventHandler(object sender, __GdViewerCnt_FileDropEvent e);

    public delegate void __GdViewerCnt_FilesDropEventHandler(object sender, __GdViewerCnt_FilesDropEvent e);

    public delegate void __GdViewerCnt_KeyPressControlEventHandler(object sender, __GdViewerCnt_KeyPressControlEvent e);

    public delegate void __GdViewerCnt_KeyUpControlEventHandler(object sender, __GdViewerCnt_KeyUpControlEvent e);

    public delegate void __GdViewerCnt_KeyDownControlEventHandler(object sender, __GdViewerCnt_KeyDownControlEvent e);

    public delegate void __GdViewerCnt_MouseMoveControlEventHandler(object sender, __GdViewerCnt_MouseMoveControlEvent e);

    public delegate void __GdViewerCnt_ClickMenuEventHandler(object sender, __GdViewerCnt_ClickMenuEvent e);

    public delegate void __GdViewerCnt_MouseDownControlEventHandler(object sender, __GdViewerCnt_MouseDownControlEvent e);

    public delegate void __GdViewerCnt_MouseUpControlEventHandler(object sender, __GdViewerCnt_MouseUpControlEvent e);
}
