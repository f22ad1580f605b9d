/*
 * For each of the two viewer wrappers, subscribes to every event the wrapper declares and fires
 * each one through its event multicaster. It checks that every event is raised with the wrapper as
 * sender. For events with ref arguments, it also checks that values the handler changes come back
 * to the caller. Events without data get plain EventHandler lambdas that record their names. All
 * other events share Manejador, bound by reflection, which records values into vistos or rewrites
 * the arguments.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using AxGdPicturePro5;
using Xunit;

namespace PruebasCSharp
{
    // El multicaster hace aquí el papel del control COM, como lo haría una vez conectado por CreateSink.
    public class VisorPruebas
    {
        /// <summary>
        /// Events carrying no data. The order matters, because the names recorded when they fire
        /// are compared to this array as a sequence.
        /// </summary>
        static readonly string[] SinDatos = { "ZoomChange", "BeforeZoomChange", "ScrollControl", "PageChange", "PictureChange", "PictureChanged", "Display", "ClickControl", "DblClickControl", "ResizeControl", "PaintControl" };

        /// <summary>
        /// Set before any event fires so Manejador can check the sender.
        /// </summary>
        object control;
        readonly List<string> vistos = new List<string>();

        // Manejador único para los eventos con datos: anota lo recibido y cambia lo que el control debe recibir de vuelta.
        void Manejador(object sender, object e)
        {
            Assert.Same(control, sender);
            dynamic d = e;
            // Keeps the text after the first underscore found from position 2 onward, so the
            // argument classes of both wrappers map to the same case labels.
            switch (e.GetType().Name.Substring(e.GetType().Name.IndexOf('_', 2) + 1))
            {
                case "DataReceivedEvent": vistos.Add(d.nPercentProgress + "/" + d.nLeftToTransfer + "/" + d.nTotalLength); break;
                case "RotationEvent": vistos.Add(d.nRotation.ToString()); break;
                case "FileDropEvent": vistos.Add(d.sFilePath); break;
                // Replacing the array checks that a ref array set in the handler reaches the
                // caller, asserted as { "c" } further down.
                case "FilesDropEvent": vistos.Add(d.nFilesCount.ToString()); d.sFilesPath = new[] { "c" }; break;
                // Incremented rather than assigned, so the 65 passed in must come back as 66.
                case "KeyPressControlEvent": d.keyAscii++; break;
                case "KeyUpControlEvent": d.keyAscii = 1; d.shift = 2; break;
                case "KeyDownControlEvent": d.keyAscii = 3; d.shift = 4; break;
                case "MouseMoveControlEvent": d.button = 1; d.shift = 2; d.x = 3; d.y = 4; break;
                case "MouseDownControlEvent": d.button = 5; d.shift = 6; d.x = 7; d.y = 8; break;
                case "MouseUpControlEvent": d.button = 9; d.shift = 10; d.x = 11; d.y = 12; break;
                // Multiplied, so the 3 passed in must come back as 30.
                case "ClickMenuEvent": d.menuItem *= 10; break;
            }
        }

        void CadaEventoLlegaYDevuelveLosCambios(object visor, dynamic com)
        {
            control = visor;
            // Manejador is a private instance method, so NonPublic | Instance is needed to find
            // it.
            MethodInfo manejador = GetType().GetMethod("Manejador", BindingFlags.NonPublic | BindingFlags.Instance);
            List<string> sinDatos = new List<string>();
            // DeclaredOnly limits this to the wrapper's own events, leaving out those inherited
            // from its base classes.
            foreach (EventInfo evento in visor.GetType().GetEvents(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly))
            {
                string nombre = evento.Name;
                if (Array.IndexOf(SinDatos, nombre) >= 0)
                    evento.AddEventHandler(visor, new EventHandler((s, e) => { Assert.Same(visor, s); sinDatos.Add(nombre); }));
                else
                    evento.AddEventHandler(visor, Delegate.CreateDelegate(evento.EventHandlerType, this, manejador));
            }
            // Each method is invoked by name and raises its event at once, so sinDatos fills in
            // the same order as SinDatos.
            foreach (string nombre in SinDatos) com.GetType().GetMethod(nombre).Invoke(com, null);
            Assert.Equal(SinDatos, sinDatos);

            // Expected to be recorded as "50/10/20": progress, bytes left and total, in that
            // order.
            com.DataReceived(50, 10, 20);
            com.Rotation(GdPicturePro5.RotateFlipType.Rotate180FlipX);
            com.FileDrop("/a.tif");
            Array archivos = new[] { "a", "b" };
            com.FilesDrop(ref archivos, 2);
            Assert.Equal(new[] { "50/10/20", "Rotate180FlipX", "/a.tif", "2" }, vistos);
            Assert.Equal(new[] { "c" }, archivos);

            // The same ref variables are reused across calls, but each expected value below comes
            // from the handler's assignments; only KeyPress depends on the value passed in.
            short k = 65, sh = 0, b = 0;
            float x = 0, y = 0;
            com.KeyPressControl(ref k); Assert.Equal(66, k);
            com.KeyUpControl(ref k, ref sh); Assert.Equal(new[] { 1, 2 }, new int[] { k, sh });
            com.KeyDownControl(ref k, ref sh); Assert.Equal(new[] { 3, 4 }, new int[] { k, sh });
            // new[] { 1f, 2, 3, 4 } is a float array, and the shorts b and sh widen to float, so
            // both sides compare as float arrays.
            com.MouseMoveControl(ref b, ref sh, ref x, ref y); Assert.Equal(new[] { 1f, 2, 3, 4 }, new[] { b, sh, x, y });
            com.MouseDownControl(ref b, ref sh, ref x, ref y); Assert.Equal(new[] { 5f, 6, 7, 8 }, new[] { b, sh, x, y });
            com.MouseUpControl(ref b, ref sh, ref x, ref y); Assert.Equal(new[] { 9f, 10, 11, 12 }, new[] { b, sh, x, y });
            int menu = 3;
            com.ClickMenu(ref menu); Assert.Equal(30, menu);
        }

        [Fact]
        public void AxGdViewerRecibeCadaEventoYDevuelveLosCambios()
        {
            // The wrapper is created without a host form; the multicaster wraps it and stands in
            // for the control firing events.
            AxGdViewer visor = new AxGdViewer();
            CadaEventoLlegaYDevuelveLosCambios(visor, new AxGdViewerEventMulticaster(visor));
        }

        [Fact]
        public void AxGdViewerCntRecibeCadaEventoYDevuelveLosCambios()
        {
            AxGdViewerCnt visor = new AxGdViewerCnt();
            CadaEventoLlegaYDevuelveLosCambios(visor, new AxGdViewerCntEventMulticaster(visor));
        }
    }
}
