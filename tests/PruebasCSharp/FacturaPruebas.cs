/*
 * xUnit tests for the validating properties of Factura and for FacturaArchivoTexto, which writes
 * invoices to a monthly text file. Each property test sets out-of-range values, checks that the
 * setter throws, and then sets a value it accepts. The file test writes one complete invoice into
 * a new temporary folder and compares the single line it reads back. The validation tests check
 * that FacturaValida reports problems by throwing ArgumentException with a message that names each
 * missing field, and returns true with an empty error once the invoice is complete.
 */
using System;
using System.IO;
using Braravan;
using Xunit;

namespace PruebasCSharp
{
    public class FacturaPruebas
    {
        /// <summary>
        /// Fills every field that FacturaValida requires on a Digital invoice. The tests pass it
        /// both a 12-character and a 13-character RFC, so both lengths are accepted.
        /// </summary>
        internal static Factura FacturaCompleta(string rfc)
        {
            Factura f = new Factura(Factura.Comprobante.Digital);
            f.Rfc = rfc;
            f.Serie = "A";
            f.Folio = 15;
            f.NumeroAprobacion = "2024123";
            f.FechaHoraExpedicion = "05/03/2024 13:45:10";
            f.MontoOperacion = 1500m;
            f.MontoImpuesto = 240.5m;
            f.EstadoComprobante = '1';
            f.EfectoComprobante = 'I';
            return f;
        }

        [Fact]
        public void RfcSerieYFolio()
        {
            Factura f = new Factura(Factura.Comprobante.Digital);
            Assert.Throws<Exception>(() => f.Rfc = "AAA01010AAA");        // 11
            Assert.Throws<Exception>(() => f.Rfc = "aaa010101aaa");
            Assert.Throws<Exception>(() => f.Rfc = "AAA010101A|A");
            // A 13-character RFC made of four letters, six digits and three letters is accepted.
            // Lowercase letters, a pipe or a length of 11 are rejected.
            f.Rfc = "AAAA010101AAA";
            Assert.Equal("AAAA010101AAA", f.Rfc);

            Assert.Throws<ArgumentException>(() => f.Serie = "ABCDEFGHIJK");
            Assert.Throws<ArgumentException>(() => f.Serie = "ab");
            Assert.Throws<ArgumentException>(() => f.Serie = "A|B");
            // A Serie made only of spaces is kept as given, while more than 10 characters,
            // lowercase letters or a pipe throw ArgumentException.
            f.Serie = "  ";
            Assert.Equal("  ", f.Serie);

            Assert.Throws<Exception>(() => f.Folio = 0);
            f.Folio = 1;
            Assert.Equal(1, f.Folio);
        }

        [Fact]
        public void NumeroAprobacionSegunTipo()
        {
            Factura digital = new Factura(Factura.Comprobante.Digital);
            // On a Digital invoice, blank text throws ArgumentException. Letters, a pipe or more
            // than 14 digits throw Exception, and exactly 14 digits are accepted.
            Assert.Throws<ArgumentException>(() => digital.NumeroAprobacion = "   ");
            Assert.Throws<Exception>(() => digital.NumeroAprobacion = "ABCD123");
            Assert.Throws<Exception>(() => digital.NumeroAprobacion = "202412345678901");
            Assert.Throws<Exception>(() => digital.NumeroAprobacion = "2024|1");
            digital.NumeroAprobacion = "20241234567890";

            Factura impreso = new Factura(Factura.Comprobante.Impreso);
            // A printed invoice (Impreso) accepts letters but rejects 11 characters, and an
            // invoice built with the parameterless constructor rejects any number.
            Assert.Throws<Exception>(() => impreso.NumeroAprobacion = "12345678901");
            impreso.NumeroAprobacion = "ABC";

            Assert.Throws<Exception>(() => new Factura().NumeroAprobacion = "2024");
        }

        [Fact]
        public void FechaHoraExpedicionSegunTipo()
        {
            Factura digital = new Factura(Factura.Comprobante.Digital);
            digital.FechaHoraExpedicion = "05/03/2024 13:45:10";
            Assert.Throws<Exception>(() => digital.FechaHoraExpedicion = "2024-03-05T13:45:10");
            Assert.Throws<Exception>(() => digital.FechaHoraExpedicion = "05/03/2024 13:45");

            Factura impreso = new Factura(Factura.Comprobante.Impreso);
            // A printed invoice accepts a time only if it is 00:00:00. A Digital one needs the
            // full dd/MM/yyyy HH:mm:ss form, seconds included.
            impreso.FechaHoraExpedicion = "05/03/2024 00:00:00";
            Assert.Throws<Exception>(() => impreso.FechaHoraExpedicion = "05/03/2024 13:45:10");

            Assert.Throws<Exception>(() => new Factura().FechaHoraExpedicion = "05/03/2024 00:00:00");
        }

        [Fact]
        public void MontosEstadoEfectoYFechaPedimento()
        {
            Factura f = new Factura(Factura.Comprobante.Digital);
            // Amounts must lie between 0 and 9999999999.99. One cent below zero and 10000000000
            // are both rejected.
            Assert.Throws<Exception>(() => f.MontoOperacion = -0.01m);
            Assert.Throws<Exception>(() => f.MontoImpuesto = 10000000000m);
            f.MontoOperacion = 9999999999.99m;

            Assert.Throws<Exception>(() => f.EstadoComprobante = '2');
            f.EstadoComprobante = '0';
            Assert.Throws<Exception>(() => f.EfectoComprobante = 'i');
            f.EfectoComprobante = 'T';

            // The setter rejects the whole array if any element is not in dd/MM/yyyy form. Setting
            // only the dates leaves Pedimento empty rather than null.
            Assert.Throws<Exception>(() => f.FechaPedimento = new[] { "05/03/2024", "2024-03-05" });
            f.FechaPedimento = new[] { "05/03/2024" };
            Assert.Single(f.FechaPedimento);
            Assert.Empty(f.Pedimento);
        }

        [Fact]
        public void ArchivoMensualConUnaLineaPorFactura()
        {
            string carpeta = Path.Combine(Path.GetTempPath(), "reporte" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(carpeta);
            Factura f = FacturaCompleta("AAA010101AAA");
            f.Pedimento = new[] { "P1", "P2" };
            f.FechaPedimento = new[] { "01/02/2024", "02/02/2024" };
            f.Aduana = new[] { "VER" };
            using (FacturaArchivoTexto archivo = FacturaArchivoTexto.CreateFacturaArchivoTexto(carpeta, '1', "AAA010101AAA", "032024"))
                archivo.AddFactura(f);

            // The file name is the type character, then the RFC, then the month and year, plus
            // ".txt". Amounts are written with two decimals, and array fields are joined with
            // commas between pipes.
            string[] lineas = File.ReadAllLines(Path.Combine(carpeta, "1AAA010101AAA032024.txt"));
            Assert.Equal(new[] { "|AAA010101AAA|A|15|2024123|05/03/2024 13:45:10|1500.00|240.50|1|I|P1,P2|01/02/2024,02/02/2024|VER|" }, lineas);
        }

        [Fact]
        public void FacturaValidaDiceLoQueFalta()
        {
            Factura f = new Factura(Factura.Comprobante.Digital);
            f.MontoImpuesto = 5m;
            string error;
            // With no RFC, no Folio and a tax of 5 against an operation amount of 0, every missing
            // item is listed in one ArgumentException.
            ArgumentException ex = Assert.Throws<ArgumentException>(() => FacturaArchivoTexto.FacturaValida(f, out error));
            Assert.Equal("Se requiere de la siguiente información:  Registro Federal de Contribuyentes, Folio, Número de Aprobación, Fecha y hora de expedición de la factura," +
                " El monto del impuesto no debe ser mayor al monto de la operación, Estado del comprobante, Efecto de comprobante", ex.Message);

            Factura g = FacturaCompleta("AAA010101AAA");
            g.Pedimento = new[] { "P1" };
            ex = Assert.Throws<ArgumentException>(() => FacturaArchivoTexto.FacturaValida(g, out error));
            Assert.Contains("El número de pedimentos debe ser igual al número de fechas de pedimentos", ex.Message);

            // Once there are as many pedimento dates as pedimentos (one each here), validation
            // passes and error is the empty string.
            g.FechaPedimento = new[] { "01/02/2024" };
            Assert.True(FacturaArchivoTexto.FacturaValida(g, out error));
            Assert.Equal("", error);
        }

        [Fact]
        public void CreateFacturaArchivoTextoRevisaSusArgumentos()
        {
            string carpeta = Path.GetTempPath();
            // Each call breaks one rule: a relative path, a folder that does not exist, a type
            // other than '1', an RFC that is too short or lowercase, or a month and year that is
            // not six digits.
            Assert.Throws<ArgumentException>(() => FacturaArchivoTexto.CreateFacturaArchivoTexto("relativa", '1', "AAA010101AAA", "032024"));
            Assert.Throws<ArgumentException>(() => FacturaArchivoTexto.CreateFacturaArchivoTexto(Path.Combine(carpeta, "a.txt"), '1', "AAA010101AAA", "032024"));
            Assert.Throws<ArgumentException>(() => FacturaArchivoTexto.CreateFacturaArchivoTexto(carpeta, '3', "AAA010101AAA", "032024"));
            Assert.Throws<ArgumentException>(() => FacturaArchivoTexto.CreateFacturaArchivoTexto(carpeta, '1', "AAA0101AAA", "032024"));
            Assert.Throws<ArgumentException>(() => FacturaArchivoTexto.CreateFacturaArchivoTexto(carpeta, '1', "aaa010101aaa", "032024"));
            Assert.Throws<ArgumentException>(() => FacturaArchivoTexto.CreateFacturaArchivoTexto(carpeta, '1', "AAA010101AAA", "32024"));
            Assert.Throws<ArgumentException>(() => FacturaArchivoTexto.CreateFacturaArchivoTexto(carpeta, '1', "AAA010101AAA", "03202X"));
        }
    }
}
