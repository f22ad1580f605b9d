/*
 * Runs in two rounds, first the viewer and then the container. In each round every handler is
 * subscribed before the multicaster is built and called, because a Raise call finds no handler
 * when nothing is subscribed and prints nothing. After each call that takes ref values, those
 * variables are printed, so the values left after the handlers ran can be seen. No form is shown;
 * the controls only serve as event sources.
 */
using System;
using AxGdPicturePro5;

namespace VisorEventos
{
    // Ejemplo de AxGdPicturePro5: crea AxGdViewer y AxGdViewerCnt sin mostrarlos, se suscribe a sus eventos y hace el
    // papel del control COM llamando a su multicaster; los manejadores cambian la tecla, la posición del
    // ratón, el menú y la lista de archivos, y el ejemplo imprime lo que el control recibe de vuelta.
    class Program
    {
        static void Main()
        {
            AxGdViewer visor = new AxGdViewer();
            // Handlers that only print leave the event data as they found it.
            visor.DataReceived += (s, e) => Console.WriteLine("AxGdViewer DataReceived: {0}% faltan {1} de {2}", e.nPercentProgress, e.nLeftToTransfer, e.nTotalLength);
            visor.ZoomChange += (s, e) => Console.WriteLine("AxGdViewer ZoomChange, remitente " + s.GetType().Name);
            visor.Rotation += (s, e) => Console.WriteLine("AxGdViewer Rotation: " + e.nRotation);
            // Setting keyAscii to 0 is the change this handler hands back through the event data.
            visor.KeyPressControl += (s, e) => { Console.WriteLine("AxGdViewer KeyPressControl: " + e.keyAscii); e.keyAscii = 0; };
            visor.MouseDownControl += (s, e) => { Console.WriteLine("AxGdViewer MouseDownControl: {0},{1}", e.x, e.y); e.x = 10; e.y = 20; };
            visor.ClickMenu += (s, e) => { Console.WriteLine("AxGdViewer ClickMenu: " + e.menuItem); e.menuItem = 2; };
            visor.FilesDrop += (s, e) => { Console.WriteLine("AxGdViewer FilesDrop: {0} archivos", e.nFilesCount); e.sFilesPath = new[] { "/tmp/uno.tif" }; };

            // The multicaster is built over the viewer and its methods are called directly, so
            // events arrive without a live COM control.
            AxGdViewerEventMulticaster com = new AxGdViewerEventMulticaster(visor);
            com.DataReceived(40, 600, 1000);
            com.ZoomChange();
            com.Rotation(GdPicturePro5.RotateFlipType.Rotate90FlipNone);
            short tecla = 65;
            // The key is passed by ref, so tecla holds whatever comes back from the event after
            // the handler ran.
            com.KeyPressControl(ref tecla);
            Console.WriteLine("  el control recibe la tecla " + tecla);
            short boton = 1, shift = 0;
            float x = 3.5f, y = 4.5f;
            // All four values go by ref; the handler sets x to 10 and y to 20 and leaves the
            // button and shift alone.
            com.MouseDownControl(ref boton, ref shift, ref x, ref y);
            Console.WriteLine("  el control recibe la posición {0},{1}", x, y);
            int menu = 7;
            com.ClickMenu(ref menu);
            Console.WriteLine("  el control recibe el menú " + menu);
            // Declared as Array because FilesDrop takes the list by ref as an Array. The string[]
            // cast when printing works because the handler also puts in a string array.
            Array archivos = new[] { "/tmp/a.tif", "/tmp/b.tif" };
            com.FilesDrop(ref archivos, 2);
            Console.WriteLine("  el control recibe los archivos " + string.Join(", ", (string[])archivos));

            AxGdViewerCnt contenedor = new AxGdViewerCnt();
            contenedor.PageChange += (s, e) => Console.WriteLine("AxGdViewerCnt PageChange, remitente " + s.GetType().Name);
            // The handler returns 13 as the key and 1 as the shift, both of which reach the ref
            // variables printed afterward.
            contenedor.KeyDownControl += (s, e) => { Console.WriteLine("AxGdViewerCnt KeyDownControl: {0} shift {1}", e.keyAscii, e.shift); e.keyAscii = 13; e.shift = 1; };
            // Only the button and x are changed, so y is expected to keep 9.
            contenedor.MouseUpControl += (s, e) => { Console.WriteLine("AxGdViewerCnt MouseUpControl: {0},{1}", e.x, e.y); e.button = 2; e.x = 0; };
            contenedor.FileDrop += (s, e) => Console.WriteLine("AxGdViewerCnt FileDrop: " + e.sFilePath);

            AxGdViewerCntEventMulticaster comCnt = new AxGdViewerCntEventMulticaster(contenedor);
            comCnt.PageChange();
            short teclaCnt = 40, shiftCnt = 0;
            comCnt.KeyDownControl(ref teclaCnt, ref shiftCnt);
            Console.WriteLine("  el control recibe la tecla {0} shift {1}", teclaCnt, shiftCnt);
            short botonCnt = 1, shiftRaton = 0;
            float xc = 8f, yc = 9f;
            comCnt.MouseUpControl(ref botonCnt, ref shiftRaton, ref xc, ref yc);
            Console.WriteLine("  el control recibe el botón {0} en {1},{2}", botonCnt, xc, yc);
            // The path is passed by value, so nothing comes back to print.
            comCnt.FileDrop("/tmp/c.pdf");
        }
    }
}
