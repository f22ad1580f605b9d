using System;
using BRARAVAN.AdministracionInterface;

namespace ConsultaPermisos
{
    // Ejemplo de BRARAVAN.AdministracionInterface: dice si el usuario entra al sistema y qué permite el objeto.
    // Uso: ConsultaPermisos.exe <conexión> <usuario> <contraseña> <sistema> <objeto>
    class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 5)
            {
                Console.WriteLine("Uso: ConsultaPermisos.exe <conexión> <usuario> <contraseña> <sistema> <objeto>");
                return 1;
            }
            Console.WriteLine("Acceso: " + new Permisos().acceso(args[1], args[2], args[3], args[0]));
            PermisosT permisos = new PermisosT();
            permisos.getPermisos(args[1], args[3], args[0]);
            Console.WriteLine("Eliminar: " + permisos.Eliminar(args[4]));
            Console.WriteLine("Ejecutar: " + permisos.Ejecutar(args[4]));
            Console.WriteLine("Imprimir: " + permisos.Imprimir(args[4]));
            Console.WriteLine("Editar: " + permisos.Editar(args[4]));
            Console.WriteLine("Agregar: " + permisos.Agregar(args[4]));
            return 0;
        }
    }
}
