using System;
using ActivacionesBRARAVAN;

namespace Activacion
{
    // Ejemplo de ActivacionesBRARAVAN: crea clsActivar para el producto dado, verifica el sistema, intenta activarlo con la
    // clave dada e imprime getError() después de cada paso.
    // Uso: Activacion.exe <idProducto> <nombreProducto> <claveEncriptacion> <clavePersistente> <claveActivacion>
    class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 5)
            {
                Console.WriteLine("Uso: Activacion.exe <idProducto> <nombreProducto> <claveEncriptacion> <clavePersistente> <claveActivacion>");
                return 1;
            }
            clsActivar activar;
            try
            {
                activar = new clsActivar(short.Parse(args[0]), args[1], 1, 0, args[2], args[3]);
            }
            catch (Exception ex)
            {
                Console.WriteLine("clsActivar: " + ex.Message);
                Environment.Exit(2);
                return 2;
            }
            Console.WriteLine("VerificarSistema: " + activar.VerificarSistema() + " " + activar.getError());
            Console.WriteLine("ActivarSistema: " + activar.ActivarSistema(args[4]) + " " + activar.getError());
            return 0;
        }
    }
}
