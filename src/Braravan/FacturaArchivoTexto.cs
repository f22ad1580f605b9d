using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace Braravan
{
	/// <summary>
	/// Writes validated invoices as pipe-delimited lines to one monthly report file. Construct only
	/// through CreateFacturaArchivoTexto, and dispose it to close the file.
	/// </summary>
	public class FacturaArchivoTexto : IDisposable
	{
		StreamWriter sw; FileStream fs;
		string m_Archivo = "";
		bool disposed = false;

		/// <summary>
		/// Checks every part of the file name before touching disk. Example: scheme '1', issuer
		/// AAA010101AAA, month 032024 gives "1AAA010101AAA032024.txt" inside ruta.
		/// </summary>
		public static FacturaArchivoTexto CreateFacturaArchivoTexto(string ruta, char numeroEsquema, String rfcEmisor, String mesAño)
		{
			if(!Path.IsPathRooted(ruta))
				throw new ArgumentException("La ruta no está debidamente formada");
			
			// A rooted path that has an extension is rejected, so ruta must name a folder.
			if(Path.HasExtension(ruta))
				throw new ArgumentException("La ruta no debe contener extensión");

			String textoError = "";
			if(!numeroEsquema.EsquemaValido(out textoError))
				throw new ArgumentException(textoError);

			if(!rfcEmisor.RfcLongitudValida())
				throw new ArgumentException("La longitud del Registro Federal de Contribuyentes no es válido");

			if(!rfcEmisor.SonMayusculas())
				throw new ArgumentException("El Registro Federal de Contribuyentes debe contener caracteres en mayúsculas");

			if(rfcEmisor.ContieneCaracterPipe())
				throw new ArgumentException("El Registro Federal de Contribuyentes no debe contener el caracter \"|\"");

			// mesAño must be exactly six digits, month first and then year (mmaaaa).
			if(mesAño.Length != 6)
				throw new ArgumentException(String.Format("La longitud de mes, año debe ser de {0} caracteres en el formato mmaaaa", 6));

			int tempInt;
			if(!int.TryParse(mesAño, out tempInt))
				throw new ArgumentException(String.Format("{0} debe ser un valor numérico", mesAño));

			//validar si es una fecha correcta
			DateTime tempFecha; bool result;
			// The day is fixed at 01 so that only month and year are checked, always as dd/MM/yyyy.
			result = DateTime.TryParseExact("01/" + mesAño.Substring(0, 2) + "/" + mesAño.Substring(2, 4), "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out tempFecha);
			if(!result)
				throw new Exception(String.Format("El argumento {0} no es correcto, verifique", mesAño));

			//path and name of file
			String archivo = Path.Combine(ruta, String.Join("", numeroEsquema, rfcEmisor, mesAño, ".txt"));

			//create file
			try
			{
				// File.Create truncates an existing file, so calling this again for the same
				// scheme, issuer and month empties that month's report.
				FileStream fs = File.Create(archivo, 2028, FileOptions.Asynchronous);
				fs.Close();
			}
			catch { throw; }

			// The constructor reopens the file that was just created and keeps it open until
			// Dispose.
			return new FacturaArchivoTexto(archivo);
		}

		/// <summary>
		/// FileShare.ReadWrite lets other readers see lines while the file is open. WriteThrough
		/// sends each write straight to disk.
		/// </summary>
		private FacturaArchivoTexto(String archivo)
		{
			this.m_Archivo = archivo;

			//el archivo se abre de la siguiente forma
			//se abre o crea si no está creado
			//si está abierto, se permite escribir y leer
			//mientras este abierto se compartirá para lectura y escritura
			//el buffer será de 2048 bytes
			//se activarán las operaciones asincronas y la escritura se escribira en disco al realizar cada escritura.
			fs = new FileStream(archivo, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite, 2048, FileOptions.WriteThrough | FileOptions.Asynchronous);

			//el StreamWrite se encarga de escribir en el fichero
			//se informa que se usará el archivo creado en el constructor
			sw = new StreamWriter(fs);
		}

		/// <summary>
		/// Throws if the invoice is invalid, so nothing is written for a rejected invoice.
		/// </summary>
		public void AddFactura(Factura factura)
		{
			//variable para almacenar los errores posibles al intentar agregar una factura
			String textoError = "";
			if(!FacturaValida(factura, out textoError))
				throw new ArgumentException(textoError);

			//se arma la cadena a ser escrita en el archivo de texto
			string dataInvoice = "|{0}|{1}|{2}|{3}|{4}|{5}|{6}|{7}|{8}|{9}|{10}|{11}|";
			// Twelve fields with a pipe at both ends. Amounts use two fixed decimals, so 1500 is
			// written as "1500.00". The customs lists are joined with commas.
			String strFactura = String.Format(dataInvoice,
				factura.Rfc,
				factura.Serie, factura.Folio.ToString(), factura.NumeroAprobacion, factura.FechaHoraExpedicion,
				factura.MontoOperacion.ToString("#########0.00"), factura.MontoImpuesto.ToString("#########0.00"),
				factura.EstadoComprobante.ToString(), factura.EfectoComprobante,
				this.GetCadenaDelimitadaPorComasFromArreglo(factura.Pedimento),
				this.GetCadenaDelimitadaPorComasFromArreglo(factura.FechaPedimento),
				this.GetCadenaDelimitadaPorComasFromArreglo(factura.Aduana));

			sw.WriteLine(strFactura);
			// Flushing after every line keeps each invoice on disk even if the writer is never
			// disposed.
			sw.Flush();
		}

		/// <summary>
		/// Joins the items with commas and adds no trailing comma. An empty array gives an empty
		/// string, so the field is written as "||".
		/// </summary>
		private String GetCadenaDelimitadaPorComasFromArreglo(String[] arreglo)
		{
			String cadenaArreglo = "";
			for(int i = 0; i < arreglo.GetLength(0); i++)
				cadenaArreglo += arreglo[i] + ",";

			if (arreglo.GetLength(0) > 0)
				cadenaArreglo = cadenaArreglo.Substring(0, cadenaArreglo.Length - ",".Length);

			return cadenaArreglo;
		}

		/// <summary>
		/// If any rule fails, this method throws ArgumentException instead of returning false. When
		/// it returns, the result is always true and textoError is always empty.
		/// </summary>
		public static bool FacturaValida(Factura factura, out String textoError)
		{
			Queue<String> mensajesError = new Queue<String>();
			if(factura.Rfc.Length == 0)
				mensajesError.Enqueue(" Registro Federal de Contribuyentes");

			if(factura.Folio == 0)
				mensajesError.Enqueue(" Folio");

			if(factura.NumeroAprobacion.Length == 0)
				mensajesError.Enqueue(" Número de Aprobación");

			if(factura.FechaHoraExpedicion.Length == 0)
				mensajesError.Enqueue(" Fecha y hora de expedición de la factura");

			if(factura.MontoImpuesto > factura.MontoOperacion)
				mensajesError.Enqueue(" El monto del impuesto no debe ser mayor al monto de la operación");

			// A blank space means the property was never set, because Limpiar and the field
			// initializers use ' ' as the unset value.
			if(factura.EstadoComprobante == ' ')
				mensajesError.Enqueue(" Estado del comprobante");

			if(factura.EfectoComprobante == ' ')
				mensajesError.Enqueue(" Efecto de comprobante");

			// Pedimento and FechaPedimento must have the same number of items. Aduana is not
			// compared with them.
			if(factura.Pedimento.GetLength(0) != factura.FechaPedimento.GetLength(0))
				mensajesError.Enqueue(" El número de pedimentos debe ser igual al número de fechas de pedimentos");

			String innerText = "";
			if(mensajesError.Count > 0)
			{
				String[] erroresArreglo = mensajesError.ToArray();
				for(int i = 0; i < erroresArreglo.GetLength(0); i++)
					innerText += erroresArreglo[i] + ",";

				if(erroresArreglo.GetLength(0) > 0)
					innerText = innerText.Substring(0, innerText.Length - ",".Length);

				throw new ArgumentException(String.Format("Se requiere de la siguiente información: {0}", innerText));
			}

			textoError = innerText;
			return mensajesError.Count == 0;
		}

		public void Dispose()
		{
			// The writer is closed before the stream so that any buffered text is written out
			// first.
			if(sw != null) sw.Close();
			if(fs != null) fs.Close();

			Dispose(true);
			GC.SuppressFinalize(this);
		}

		private void Dispose(bool disposing)
		{
			if(!disposed) disposed = true;
		}
	}
}
