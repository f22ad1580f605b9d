/*
 * Turns the viewer's COM event callbacks into .NET events. AxGdViewerCntEventMulticaster
 * implements the GdPicturePro5.__GdViewerCnt callback interface. Each callback packs its arguments
 * into one of the argument classes here, or a plain EventArgs when it has none, and passes it to
 * the matching RaiseOn method of the AxGdViewerCnt given at construction, with that control as
 * sender. For callbacks with ref parameters, the values are read back from the argument object
 * after the raise call returns, so handlers can change what goes back to the viewer.
 */
namespace AxGdPicturePro5 {
    using System;
    using System.Drawing;
    using System.Windows.Forms;
    using System.Runtime.InteropServices;


    #pragma warning disable 1591

    /// <summary>
    /// Carries the three integers of the DataReceived callback. None of them are ref in that
    /// callback, so edits made by handlers are not passed back.
    /// </summary>
    public class __GdViewerCnt_DataReceivedEvent {
        public int nPercentProgress;
        
        public int nLeftToTransfer;
        
        public int nTotalLength;
        public __GdViewerCnt_DataReceivedEvent(int nPercentProgress, int nLeftToTransfer, int nTotalLength) {
            this.nPercentProgress = nPercentProgress;
            this.nLeftToTransfer = nLeftToTransfer;
            this.nTotalLength = nTotalLength;
        }
    }

    /// <summary>
    /// Wraps the rotate/flip value given to the Rotation callback, in the library's own
    /// RotateFlipType rather than System.Drawing's.
    /// </summary>
    public class __GdViewerCnt_RotationEvent {
        public GdPicturePro5.RotateFlipType nRotation;
        public __GdViewerCnt_RotationEvent(GdPicturePro5.RotateFlipType nRotation) {
            this.nRotation = nRotation;
        }
    }

    public class __GdViewerCnt_FileDropEvent {
        public string sFilePath;
        public __GdViewerCnt_FileDropEvent(string sFilePath) {
            this.sFilePath = sFilePath;
        }
    }

    /// <summary>
    /// The array is stored by reference, and a handler may replace it with a different array to
    /// send back. nFilesCount is never copied back, so it can stop matching a replaced array.
    /// </summary>
    public class __GdViewerCnt_FilesDropEvent {
        public System.Array sFilesPath;
        
        public int nFilesCount;
        public __GdViewerCnt_FilesDropEvent(System.Array sFilesPath, int nFilesCount) {
            this.sFilesPath = sFilesPath;
            this.nFilesCount = nFilesCount;
        }
    }

    /// <summary>
    /// keyAscii is writable; whatever value it holds after the raise call becomes the viewer's ref
    /// argument.
    /// </summary>
    public class __GdViewerCnt_KeyPressControlEvent {
        public short keyAscii;
        public __GdViewerCnt_KeyPressControlEvent(short keyAscii) {
            this.keyAscii = keyAscii;
        }
    }

    /// <summary>
    /// Both fields are copied back into the viewer's ref arguments once the raise call returns.
    /// </summary>
    public class __GdViewerCnt_KeyUpControlEvent {
        public short keyAscii;
        
        public short shift;
        public __GdViewerCnt_KeyUpControlEvent(short keyAscii, short shift) {
            this.keyAscii = keyAscii;
            this.shift = shift;
        }
    }

    public class __GdViewerCnt_KeyDownControlEvent {
        public short keyAscii;
        
        public short shift;
        public __GdViewerCnt_KeyDownControlEvent(short keyAscii, short shift) {
            this.keyAscii = keyAscii;
            this.shift = shift;
        }
    }

    /// <summary>
    /// Mouse callback data: button and shift as short codes, position as float. All four fields are
    /// written back to the caller's ref parameters after the event is raised.
    /// </summary>
    public class __GdViewerCnt_MouseMoveControlEvent {
        public short button;
        
        public short shift;
        
        public float x;
        
        public float y;
        public __GdViewerCnt_MouseMoveControlEvent(short button, short shift, float x, float y) {
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
        }
    }

    /// <summary>
    /// menuItem is copied back to the ClickMenu ref parameter, so a handler can substitute another
    /// item number.
    /// </summary>
    public class __GdViewerCnt_ClickMenuEvent {
        public int menuItem;
        public __GdViewerCnt_ClickMenuEvent(int menuItem) {
            this.menuItem = menuItem;
        }
    }

    public class __GdViewerCnt_MouseDownControlEvent {
        public short button;
        
        public short shift;
        
        public float x;
        
        public float y;
        public __GdViewerCnt_MouseDownControlEvent(short button, short shift, float x, float y) {
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
        }
    }

    public class __GdViewerCnt_MouseUpControlEvent {
        public short button;
        
        public short shift;
        
        public float x;
        
        public float y;
        public __GdViewerCnt_MouseUpControlEvent(short button, short shift, float x, float y) {
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
        }
    }

    /// <summary>
    /// ClassInterfaceType.None keeps COM from generating a class interface, so COM clients see this
    /// object only through the __GdViewerCnt interface it implements.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class AxGdViewerCntEventMulticaster : GdPicturePro5.__GdViewerCnt {
        
        /// <summary>
        /// Target control for every forwarded event; also passed as the sender argument.
        /// </summary>
        private AxGdViewerCnt parent;
        
        /// <summary>
        /// The parent is stored without a null check; a null parent would fail only when the first
        /// callback arrives.
        /// </summary>
        public AxGdViewerCntEventMulticaster(AxGdViewerCnt parent) {
            this.parent = parent;
        }
        
        /// <summary>
        /// The arguments are passed by value, so nothing a handler does to e reaches the viewer.
        /// </summary>
        public virtual void DataReceived(int nPercentProgress, int nLeftToTransfer, int nTotalLength) {
            __GdViewerCnt_DataReceivedEvent e = new __GdViewerCnt_DataReceivedEvent(nPercentProgress, nLeftToTransfer, nTotalLength);
            parent.RaiseOnDataReceived(parent, e);
        }
        
        /// <summary>
        /// Callbacks with no arguments send a new, empty EventArgs each time.
        /// </summary>
        public virtual void ZoomChange() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnZoomChange(parent, e);
        }
        
        public virtual void BeforeZoomChange() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnBeforeZoomChange(parent, e);
        }
        
        public virtual void ScrollControl() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnScrollControl(parent, e);
        }
        
        public virtual void Rotation(GdPicturePro5.RotateFlipType nRotation) {
            __GdViewerCnt_RotationEvent e = new __GdViewerCnt_RotationEvent(nRotation);
            parent.RaiseOnRotation(parent, e);
        }
        
        public virtual void PageChange() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnPageChange(parent, e);
        }
        
        public virtual void FileDrop(string sFilePath) {
            __GdViewerCnt_FileDropEvent e = new __GdViewerCnt_FileDropEvent(sFilePath);
            parent.RaiseOnFileDrop(parent, e);
        }
        
        /// <summary>
        /// Only the array reference is returned through ref. nFilesCount goes one way, into the
        /// event object.
        /// </summary>
        public virtual void FilesDrop(ref System.Array sFilesPath, int nFilesCount) {
            __GdViewerCnt_FilesDropEvent e = new __GdViewerCnt_FilesDropEvent(sFilesPath, nFilesCount);
            parent.RaiseOnFilesDrop(parent, e);
            // Must run after the raise call; reading e before it would return the original array
            // even if a handler swapped it.
            sFilesPath = e.sFilesPath;
        }
        
        public virtual void PictureChange() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnPictureChange(parent, e);
        }
        
        public virtual void PictureChanged() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnPictureChanged(parent, e);
        }
        
        public virtual void Display() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnDisplay(parent, e);
        }
        
        /// <summary>
        /// Copy-in, raise, copy-out: keyAscii is boxed into e, handlers run through the parent,
        /// then e.keyAscii overwrites the ref argument. If a handler sets it to 0, the viewer
        /// receives 0.
        /// </summary>
        public virtual void KeyPressControl(ref short keyAscii) {
            __GdViewerCnt_KeyPressControlEvent e = new __GdViewerCnt_KeyPressControlEvent(keyAscii);
            parent.RaiseOnKeyPressControl(parent, e);
            keyAscii = e.keyAscii;
        }
        
        /// <summary>
        /// Both ref values are returned after raising. KeyDownControl below follows the same order.
        /// </summary>
        public virtual void KeyUpControl(ref short keyAscii, ref short shift) {
            __GdViewerCnt_KeyUpControlEvent e = new __GdViewerCnt_KeyUpControlEvent(keyAscii, shift);
            parent.RaiseOnKeyUpControl(parent, e);
            keyAscii = e.keyAscii;
            shift = e.shift;
        }
        
        public virtual void KeyDownControl(ref short keyAscii, ref short shift) {
            __GdViewerCnt_KeyDownControlEvent e = new __GdViewerCnt_KeyDownControlEvent(keyAscii, shift);
            parent.RaiseOnKeyDownControl(parent, e);
            keyAscii = e.keyAscii;
            shift = e.shift;
        }
        
        /// <summary>
        /// All four ref parameters are refreshed from e, so a handler could, for example, change x
        /// from 120.5 to 0 and the viewer would see 0.
        /// </summary>
        public virtual void MouseMoveControl(ref short button, ref short shift, ref float x, ref float y) {
            __GdViewerCnt_MouseMoveControlEvent e = new __GdViewerCnt_MouseMoveControlEvent(button, shift, x, y);
            parent.RaiseOnMouseMoveControl(parent, e);
            button = e.button;
            shift = e.shift;
            x = e.x;
            y = e.y;
        }
        
        public virtual void ClickControl() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnClickControl(parent, e);
        }
        
        /// <summary>
        /// The menu number goes out in e and comes back from e.menuItem after the handlers run.
        /// </summary>
        public virtual void ClickMenu(ref int menuItem) {
            __GdViewerCnt_ClickMenuEvent e = new __GdViewerCnt_ClickMenuEvent(menuItem);
            parent.RaiseOnClickMenu(parent, e);
            menuItem = e.menuItem;
        }
        
        public virtual void DblClickControl() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnDblClickControl(parent, e);
        }
        
        /// <summary>
        /// Same copy-in, raise, copy-out pattern as MouseMoveControl, using the MouseDown argument
        /// class.
        /// </summary>
        public virtual void MouseDownControl(ref short button, ref short shift, ref float x, ref float y) {
            __GdViewerCnt_MouseDownControlEvent e = new __GdViewerCnt_MouseDownControlEvent(button, shift, x, y);
            parent.RaiseOnMouseDownControl(parent, e);
            button = e.button;
            shift = e.shift;
            x = e.x;
            y = e.y;
        }
        
        /// <summary>
        /// Mirrors MouseDownControl for button release: every field of e is written back to the
        /// caller.
        /// </summary>
        public virtual void MouseUpControl(ref short button, ref short shift, ref float x, ref float y) {
            __GdViewerCnt_MouseUpControlEvent e = new __GdViewerCnt_MouseUpControlEvent(button, shift, x, y);
            parent.RaiseOnMouseUpControl(parent, e);
            button = e.button;
            shift = e.shift;
            x = e.x;
            y = e.y;
        }
        
        public virtual void ResizeControl() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnResizeControl(parent, e);
        }
        
        /// <summary>
        /// Last callback of the interface; like the other parameterless callbacks, it only forwards
        /// an empty EventArgs to the parent.
        /// </summary>
        public virtual void PaintControl() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnPaintControl(parent, e);
        }
    }
    #pragma warning restore 1591
}
