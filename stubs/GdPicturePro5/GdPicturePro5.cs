// Sustituto de la biblioteca de tipos COM de GdPicture Pro 5: solo el enumerado RotateFlipType y las
// interfaces de eventos __GdViewer y __GdViewerCnt que implementan los multicasters de AxGdPicturePro5.
using System;

namespace GdPicturePro5
{
    public enum RotateFlipType
    {
        RotateNoneFlipNone = 0,
        Rotate90FlipNone = 1,
        Rotate180FlipNone = 2,
        Rotate270FlipNone = 3,
        RotateNoneFlipX = 4,
        Rotate90FlipX = 5,
        Rotate180FlipX = 6,
        Rotate270FlipX = 7
    }

    public interface __GdViewer
    {
        void DataReceived(int nPercentProgress, int nLeftToTransfer, int nTotalLength);
        void ZoomChange();
        void BeforeZoomChange();
        void ScrollControl();
        void Rotation(RotateFlipType nRotation);
        void PageChange();
        void FileDrop(string sFilePath);
        void FilesDrop(ref Array sFilesPath, int nFilesCount);
        void PictureChange();
        void PictureChanged();
        void Display();
        void KeyPressControl(ref short keyAscii);
        void KeyUpControl(ref short keyAscii, ref short shift);
        void KeyDownControl(ref short keyAscii, ref short shift);
        void MouseMoveControl(ref short button, ref short shift, ref float x, ref float y);
        void ClickControl();
        void ClickMenu(ref int menuItem);
        void DblClickControl();
        void MouseDownControl(ref short button, ref short shift, ref float x, ref float y);
        void MouseUpControl(ref short button, ref short shift, ref float x, ref float y);
        void ResizeControl();
        void PaintControl();
    }

    /// <summary>
    /// This stub declares the event interface without the Guid, InterfaceType and DispId attributes
    /// that a tlbimp-generated interop interface carries.
    /// </summary>
    public interface __GdViewerCnt
    {
        void DataReceived(int nPercentProgress, int nLeftToTransfer, int nTotalLength);
        void ZoomChange();
        void BeforeZoomChange();
        void ScrollControl();
        void Rotation(RotateFlipType nRotation);
        void PageChange();
        void FileDrop(string sFilePath);
        void FilesDrop(ref Array sFilesPath, int nFilesCount);
        void PictureChange();
        void PictureChanged();
        void Display();
        void KeyPressControl(ref short keyAscii);
        void KeyUpControl(ref short keyAscii, ref short shift);
        void KeyDownControl(ref short keyAscii, ref short shift);
        void MouseMoveControl(ref short button, ref short shift, ref float x, ref float y);
        void ClickControl();
        void ClickMenu(ref int menuItem);
        void DblClickControl();
        void MouseDownControl(ref short button, ref short shift, ref float x, ref float y);
        void MouseUpControl(ref short button, ref short shift, ref float x, ref float y);
        void ResizeControl();
        void PaintControl();
    }
}
