/*
 * Opens the month's report in the given folder and reads the invoice file line by line. Each
 * line's semicolon-separated fields become a digital Factura, which is added to the report. Every
 * line is reported as added or rejected, and a rejected line does not stop the rest. The report is
 * disposed when the loop ends, and after that the expected file path is printed.
 */
using System;
using System.IO;
using Braravan;

namespace ReporteMensual
{
    // Ejemplo de Braravan: crea el reporte del mes en una carpeta y agrega las facturas de un archivo de texto.
    // Uso: ReporteMensual.exe <carpeta> <esquema> <rfcEmisor> <mmaaaa> <facturas.txt>
    // Cada línea del archivo: rfc;serie;folio;numeroAprobacion;dd/MM/yyyy HH:mm:ss;monto;impuesto;estado;efecto
    class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 5)
            {
                Console.WriteLine("Uso: ReporteMensual.exe <carpeta> <esquema> <rfcEmisor> <mmaaaa> <facturas.txt>");
                return 1;
            }
            // Only the first character of the schema argument reaches the factory, and the folder
            // is made absolute first.
            using (FacturaArchivoTexto reporte = FacturaArchivoTexto.CreateFacturaArchivoTexto(Path.GetFullPath(args[0]), args[1][0], args[2], args[3]))
            {
                int linea = 0;
                foreach (string texto in File.ReadAllLines(args[4]))
                {
                    linea++;
                    if (texto.Trim().Length == 0) continue;
                    try
                    {
                        string[] campos = texto.Split(';');
                        Factura factura = new Factura(Factura.Comprobante.Digital);
                        factura.Rfc = campos[0];
                        factura.Serie = campos[1];
                        factura.Folio = int.Parse(campos[2]);
                        factura.NumeroAprobacion = campos[3];
                        factura.FechaHoraExpedicion = campos[4];
                        // Amounts use '.' as the decimal separator whatever the machine's culture
                        // is.
                        factura.MontoOperacion = decimal.Parse(campos[5], System.Globalization.CultureInfo.InvariantCulture);
                        factura.MontoImpuesto = decimal.Parse(campos[6], System.Globalization.CultureInfo.InvariantCulture);
                        // State and effect each keep only the first character of their field.
                        factura.EstadoComprobante = campos[7][0];
                        factura.EfectoComprobante = campos[8][0];
                        reporte.AddFactura(factura);
                        Console.WriteLine("Factura {0}: agregada", linea);
                    }
                    catch (Exception ex)
                    {
                        // Any failure on the line ends up here: a missing field, a number that
                        // does not parse, or an exception from AddFactura.
                        Console.WriteLine("Factura {0}: rechazada: {1}", linea, ex.Message);
                    }
                }
            }
            // The path is built from the arguments with the whole schema argument, not read back
            // from the report.
            Console.WriteLine("Reporte: " + Path.Combine(Path.GetFullPath(args[0]), args[1] + args[2] + args[3] + ".txt"));
            return 0;
        }
    }
}
