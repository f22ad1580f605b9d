/*
 * Wraps the callbacks of the GdPicturePro5 viewer's __GdViewer event interface in .NET argument
 * objects and hands them to the owning AxGdViewer. Each small class holds the parameters of one
 * callback as public, writable fields. AxGdViewerEventMulticaster implements the callback
 * interface. Each of its methods builds an argument object, or a plain EventArgs when the callback
 * has no parameters, and calls the matching RaiseOn method on the parent with the parent as
 * sender. For callbacks with ref parameters, the fields are copied back after the Raise call, so a
 * handler's edits reach the caller of the callback.
 */
using System;
using System.Drawing;
using System.Drawing.Design;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Windows.Forms;

namespace AxGdPicturePro5
{
	/// <summary>
	/// Progress values for one DataReceived callback. That callback takes its values by value, so a
	/// handler that changes these fields changes nothing outside this object.
	/// </summary>
	public class __GdViewer_DataReceivedEvent
	{
		public int nPercentProgress;
		public int nLeftToTransfer;
		public int nTotalLength;
		
		public __GdViewer_DataReceivedEvent(int nPercentProgress, int nLeftToTransfer, int nTotalLength)
		{
			this.nPercentProgress = nPercentProgress;
			this.nLeftToTransfer = nLeftToTransfer;
			this.nTotalLength = nTotalLength;
		}
	}

	/// <summary>
	/// The rotation is passed by value, so the caller of Rotation never sees a new value a handler
	/// writes into nRotation.
	/// </summary>
	public class __GdViewer_RotationEvent
	{
		public GdPicturePro5.RotateFlipType nRotation;
		
		public __GdViewer_RotationEvent(GdPicturePro5.RotateFlipType nRotation)
		{
			this.nRotation = nRotation;
		}
	}

	public class __GdViewer_FileDropEvent
	{
		public string sFilePath;
		
		public __GdViewer_FileDropEvent(string sFilePath)
		{
			this.sFilePath = sFilePath;
		}
	}

	/// <summary>
	/// After handlers run, FilesDrop writes only sFilesPath back through its ref parameter. A
	/// change to nFilesCount stays inside this object, so a handler that swaps the array leaves the
	/// count the caller passed unchanged.
	/// </summary>
	public class __GdViewer_FilesDropEvent
	{
		public Array sFilesPath;
		public int nFilesCount;
		
		public __GdViewer_FilesDropEvent(Array sFilesPath, int nFilesCount)
		{
			this.sFilesPath = sFilesPath;
			this.nFilesCount = nFilesCount;
		}
	}

	/// <summary>
	/// KeyPressControl copies keyAscii back after handlers run, so a handler can replace the key
	/// value that the caller of the callback sees.
	/// </summary>
	public class __GdViewer_KeyPressControlEvent
	{
		public short keyAscii;
		
		public __GdViewer_KeyPressControlEvent(short keyAscii)
		{
			this.keyAscii = keyAscii;
		}
	}

	/// <summary>
	/// KeyUpControl copies both keyAscii and shift back to the caller once handlers return. The
	/// KeyDown class below is handled the same way.
	/// </summary>
	public class __GdViewer_KeyUpControlEvent
	{
		public short keyAscii;
		public short shift;
		
		public __GdViewer_KeyUpControlEvent(short keyAscii, short shift)
		{
			this.keyAscii = keyAscii;
			this.shift = shift;
		}
	}

	public class __GdViewer_KeyDownControlEvent
	{
		public short keyAscii;
		public short shift;
		
		public __GdViewer_KeyDownControlEvent(short keyAscii, short shift)
		{
			this.keyAscii = keyAscii;
			this.shift = shift;
		}
	}

	/// <summary>
	/// All four fields are written back through the ref parameters of MouseMoveControl. The Down
	/// and Up classes below follow the same round trip.
	/// </summary>
	public class __GdViewer_MouseMoveControlEvent
	{
		public short button;
		public short shift;
		public float x;
		public float y;
		
		public __GdViewer_MouseMoveControlEvent(short button, short shift, float x, float y)
		{
			this.button = button;
			this.shift = shift;
			this.x = x;
			this.y = y;
		}
	}

	/// <summary>
	/// ClickMenu copies menuItem back, so a handler can change the item number the caller receives.
	/// </summary>
	public class __GdViewer_ClickMenuEvent
	{
		public int menuItem;
		
		public __GdViewer_ClickMenuEvent(int menuItem)
		{
			this.menuItem = menuItem;
		}
	}

	public class __GdViewer_MouseDownControlEvent
	{
		public short button;
		public short shift;
		public float x;
		public float y;
		
		public __GdViewer_MouseDownControlEvent(short button, short shift, float x, float y)
		{
			this.button = button;
			this.shift = shift;
			this.x = x;
			this.y = y;
		}
	}

	public class __GdViewer_MouseUpControlEvent
	{
		public short button;
		public short shift;
		public float x;
		public float y;
		
		public __GdViewer_MouseUpControlEvent(short button, short shift, float x, float y)
		{
			this.button = button;
			this.shift = shift;
			this.x = x;
			this.y = y;
		}
	}

	/// <summary>
	/// ClassInterfaceType.None stops a class interface from being generated for COM, so COM clients
	/// reach this object only through the callback interface it implements.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	public class AxGdViewerEventMulticaster : GdPicturePro5.__GdViewer
	{
		/// <summary>
		/// Set once by the constructor and dereferenced by every callback, so with a null parent
		/// each callback throws a NullReferenceException.
		/// </summary>
		AxGdViewer parent;
		
		public AxGdViewerEventMulticaster(AxGdViewer parent)
		{
			this.parent = parent;
		}

		public virtual void DataReceived(int nPercentProgress, int nLeftToTransfer, int nTotalLength)
		{
			// Nothing is copied back here because none of the three parameters is passed by ref.
			__GdViewer_DataReceivedEvent e = new __GdViewer_DataReceivedEvent(nPercentProgress, nLeftToTransfer, nTotalLength);
			parent.RaiseOnDataReceived(parent, e);
		}

		public virtual void ZoomChange()
		{
			// Parameterless callbacks raise a new, empty EventArgs on each call, so no state is
			// carried from one call to the next.
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnZoomChange(parent, e);
		}

		public virtual void BeforeZoomChange()
		{
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnBeforeZoomChange(parent, e);
		}

		public virtual void ScrollControl()
		{
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnScrollControl(parent, e);
		}

		public virtual void Rotation(GdPicturePro5.RotateFlipType nRotation)
		{
			__GdViewer_RotationEvent e = new __GdViewer_RotationEvent(nRotation);
			parent.RaiseOnRotation(parent, e);
		}

		public virtual void PageChange()
		{
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnPageChange(parent, e);
		}

		public virtual void FileDrop(string sFilePath)
		{
			__GdViewer_FileDropEvent e = new __GdViewer_FileDropEvent(sFilePath);
			parent.RaiseOnFileDrop(parent, e);
		}

		public virtual void FilesDrop(ref Array sFilesPath, int nFilesCount)
		{
			__GdViewer_FilesDropEvent e = new __GdViewer_FilesDropEvent(sFilesPath, nFilesCount);
			parent.RaiseOnFilesDrop(parent, e);
			// Reading the field after the Raise call returns whatever array a handler left in
			// e.sFilesPath, which may be a different array from the one passed in.
			sFilesPath = e.sFilesPath;
		}

		public virtual void PictureChange()
		{
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnPictureChange(parent, e);
		}

		public virtual void PictureChanged()
		{
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnPictureChanged(parent, e);
		}

		public virtual void Display()
		{
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnDisplay(parent, e);
		}

		public virtual void KeyPressControl(ref short keyAscii)
		{
			__GdViewer_KeyPressControlEvent e = new __GdViewer_KeyPressControlEvent(keyAscii);
			parent.RaiseOnKeyPressControl(parent, e);
			// The write-back has to follow the Raise call. Without it, a handler's change to
			// e.keyAscii would be lost when this method returns.
			keyAscii = e.keyAscii;
		}

		public virtual void KeyUpControl(ref short keyAscii, ref short shift)
		{
			__GdViewer_KeyUpControlEvent e = new __GdViewer_KeyUpControlEvent(keyAscii, shift);
			parent.RaiseOnKeyUpControl(parent, e);
			keyAscii = e.keyAscii;
			shift = e.shift;
		}

		public virtual void KeyDownControl(ref short keyAscii, ref short shift)
		{
			__GdViewer_KeyDownControlEvent e = new __GdViewer_KeyDownControlEvent(keyAscii, shift);
			parent.RaiseOnKeyDownControl(parent, e);
			keyAscii = e.keyAscii;
			shift = e.shift;
		}

		public virtual void MouseMoveControl(ref short button, ref short shift, ref float x, ref float y)
		{
			// Values flow out and back. With x = 10 passed in, a handler that sets e.x to 20
			// leaves x at 20 for the caller once this method returns.
			__GdViewer_MouseMoveControlEvent e = new __GdViewer_MouseMoveControlEvent(button, shift, x, y);
			parent.RaiseOnMouseMoveControl(parent, e);
			button = e.button;
			shift = e.shift;
			x = e.x;
			y = e.y;
		}

		public virtual void ClickControl()
		{
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnClickControl(parent, e);
		}

		public virtual void ClickMenu(ref int menuItem)
		{
			__GdViewer_ClickMenuEvent e = new __GdViewer_ClickMenuEvent(menuItem);
			parent.RaiseOnClickMenu(parent, e);
			// If no handler touches e.menuItem, the caller gets back the same item number it
			// passed in.
			menuItem = e.menuItem;
		}

		public virtual void DblClickControl()
		{
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnDblClickControl(parent, e);
		}

		public virtual void MouseDownControl(ref short button, ref short shift, ref float x, ref float y)
		{
			__GdViewer_MouseDownControlEvent e = new __GdViewer_MouseDownControlEvent(button, shift, x, y);
			parent.RaiseOnMouseDownControl(parent, e);
			button = e.button;
			shift = e.shift;
			x = e.x;
			y = e.y;
		}

		public virtual void MouseUpControl(ref short button, ref short shift, ref float x, ref float y)
		{
			__GdViewer_MouseUpControlEvent e = new __GdViewer_MouseUpControlEvent(button, shift, x, y);
			parent.RaiseOnMouseUpControl(parent, e);
			button = e.button;
			shift = e.shift;
			x = e.x;
			y = e.y;
		}

		public virtual void ResizeControl()
		{
			System.EventArgs e = new System.EventArgs();
			// ResizeControl and PaintControl carry no data, so neither has anything to write back
			// after its Raise call.
			parent.RaiseOnResizeControl(parent, e);
		}

		public virtual void PaintControl()
		{
			System.EventArgs e = new System.EventArgs();
			parent.RaiseOnPaintControl(parent, e);
		}
	}
}
