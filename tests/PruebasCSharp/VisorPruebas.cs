using System;
using System.Collections.Generic;
using AxGdPicturePro5;
using Xunit;

namespace PruebasCSharp
{
    // El multicaster hace aquí el papel del control COM, como lo haría una vez conectado por CreateSink.
    public class VisorPruebas
    {
        static readonly string[] SinDatos = { "ZoomChange", "BeforeZoomChange", "ScrollControl", "PageChange", "PictureChange", "PictureChanged", "Display", "ClickControl", "DblClickControl", "ResizeControl", "PaintControl" };

        static void EventosSinDatos(object control, object multicaster)
        {
            List<string> recibidos = new List<string>();
            foreach (string nombre in SinDatos)
            {
                string n = nombre;
                control.GetType().GetEvent(n).AddEventHandler(control, new EventHandler((s, e) => { Assert.Same(control, s); recibidos.Add(n); }));
                multicaster.GetType().GetMethod(n).Invoke(multicaster, null);
            }
            Assert.Equal(SinDatos, recibidos);
        }

        [Fact]
        public void AxGdViewerRecibeCadaEventoYDevuelveLosCambios()
        {
            AxGdViewer visor = new AxGdViewer();
            AxGdViewerEventMulticaster com = new AxGdViewerEventMulticaster(visor);
            EventosSinDatos(visor, com);

            List<string> vistos = new List<string>();
            visor.DataReceived += (s, e) => { Assert.Same(visor, s); vistos.Add(e.nPercentProgress + "/" + e.nLeftToTransfer + "/" + e.nTotalLength); };
            visor.Rotation += (s, e) => vistos.Add(e.nRotation.ToString());
            visor.FileDrop += (s, e) => vistos.Add(e.sFilePath);
            visor.FilesDrop += (s, e) => { vistos.Add(e.nFilesCount.ToString()); e.sFilesPath = new[] { "c" }; };
            visor.KeyPressControl += (s, e) => e.keyAscii++;
            visor.KeyUpControl += (s, e) => { e.keyAscii = 1; e.shift = 2; };
            visor.KeyDownControl += (s, e) => { e.keyAscii = 3; e.shift = 4; };
            visor.MouseMoveControl += (s, e) => { e.button = 1; e.shift = 2; e.x = 3; e.y = 4; };
            visor.MouseDownControl += (s, e) => { e.button = 5; e.shift = 6; e.x = 7; e.y = 8; };
            visor.MouseUpControl += (s, e) => { e.button = 9; e.shift = 10; e.x = 11; e.y = 12; };
            visor.ClickMenu += (s, e) => e.menuItem *= 10;

            com.DataReceived(50, 10, 20);
            com.Rotation(GdPicturePro5.RotateFlipType.Rotate180FlipX);
            com.FileDrop("/a.tif");
            Array archivos = new[] { "a", "b" };
            com.FilesDrop(ref archivos, 2);
            Assert.Equal(new[] { "50/10/20", "Rotate180FlipX", "/a.tif", "2" }, vistos);
            Assert.Equal(new[] { "c" }, archivos);

            short k = 65, sh = 0, b = 0;
            float x = 0, y = 0;
            com.KeyPressControl(ref k); Assert.Equal(66, k);
            com.KeyUpControl(ref k, ref sh); Assert.Equal(new[] { 1, 2 }, new int[] { k, sh });
            com.KeyDownControl(ref k, ref sh); Assert.Equal(new[] { 3, 4 }, new int[] { k, sh });
            com.MouseMoveControl(ref b, ref sh, ref x, ref y); Assert.Equal(new[] { 1f, 2, 3, 4 }, new[] { b, sh, x, y });
            com.MouseDownControl(ref b, ref sh, ref x, ref y); Assert.Equal(new[] { 5f, 6, 7, 8 }, new[] { b, sh, x, y });
            com.MouseUpControl(ref b, ref sh, ref x, ref y); Assert.Equal(new[] { 9f, 10, 11, 12 }, new[] { b, sh, x, y });
            int menu = 3;
            com.ClickMenu(ref menu); Assert.Equal(30, menu);
        }

        [Fact]
        public void AxGdViewerCntRecibeCadaEventoYDevuelveLosCambios()
        {
            AxGdViewerCnt visor = new AxGdViewerCnt();
            AxGdViewerCntEventMulticaster com = new AxGdViewerCntEventMulticaster(visor);
            EventosSinDatos(visor, com);

            List<string> vistos = new List<string>();
            visor.DataReceived += (s, e) => { Assert.Same(visor, s); vistos.Add(e.nPercentProgress + "/" + e.nLeftToTransfer + "/" + e.nTotalLength); };
            visor.Rotation += (s, e) => vistos.Add(e.nRotation.ToString());
            visor.FileDrop += (s, e) => vistos.Add(e.sFilePath);
            visor.FilesDrop += (s, e) => { vistos.Add(e.nFilesCount.ToString()); e.sFilesPath = new[] { "c" }; };
            visor.KeyPressControl += (s, e) => e.keyAscii++;
            visor.KeyUpControl += (s, e) => { e.keyAscii = 1; e.shift = 2; };
            visor.KeyDownControl += (s, e) => { e.keyAscii = 3; e.shift = 4; };
            visor.MouseMoveControl += (s, e) => { e.button = 1; e.shift = 2; e.x = 3; e.y = 4; };
            visor.MouseDownControl += (s, e) => { e.button = 5; e.shift = 6; e.x = 7; e.y = 8; };
            visor.MouseUpControl += (s, e) => { e.button = 9; e.shift = 10; e.x = 11; e.y = 12; };
            visor.ClickMenu += (s, e) => e.menuItem *= 10;

            com.DataReceived(50, 10, 20);
            com.Rotation(GdPicturePro5.RotateFlipType.Rotate180FlipX);
            com.FileDrop("/a.tif");
            Array archivos = new[] { "a", "b" };
            com.FilesDrop(ref archivos, 2);
            Assert.Equal(new[] { "50/10/20", "Rotate180FlipX", "/a.tif", "2" }, vistos);
            Assert.Equal(new[] { "c" }, archivos);

            short k = 65, sh = 0, b = 0;
            float x = 0, y = 0;
            com.KeyPressControl(ref k); Assert.Equal(66, k);
            com.KeyUpControl(ref k, ref sh); Assert.Equal(new[] { 1, 2 }, new int[] { k, sh });
            com.KeyDownControl(ref k, ref sh); Assert.Equal(new[] { 3, 4 }, new int[] { k, sh });
            com.MouseMoveControl(ref b, ref sh, ref x, ref y); Assert.Equal(new[] { 1f, 2, 3, 4 }, new[] { b, sh, x, y });
            com.MouseDownControl(ref b, ref sh, ref x, ref y); Assert.Equal(new[] { 5f, 6, 7, 8 }, new[] { b, sh, x, y });
            com.MouseUpControl(ref b, ref sh, ref x, ref y); Assert.Equal(new[] { 9f, 10, 11, 12 }, new[] { b, sh, x, y });
            int menu = 3;
            com.ClickMenu(ref menu); Assert.Equal(30, menu);
        }
    }
}
