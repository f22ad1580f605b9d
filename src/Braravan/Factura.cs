using System;
using System.Globalization;

namespace Braravan
{
	//en esta clase se realizan validaciones de los campos del archivo de texto para exportar las facturas
	public class Factura
	{
		/// <summary>
		/// The document type decides how the issue date and the approval number are checked. Set it
		/// before those two properties.
		/// </summary>
		public enum Comprobante
		{
			//default, no se ha establecido el tipo de factura
			Indefinido = 0,

			//factura digital
			Digital = 1,

			//factura impresa
			Impreso = 2
		}

		//tipo de comprobante
		private Comprobante m_TipoComprobante;

		//cultura en español
		private CultureInfo ci = new CultureInfo("es-MX");

		//para el primer campo del archivo de texto, solo se pueden admitir 12 o 13 caracteres
		private String m_Rfc = "";
		
		//para el segundo campo del archivo de texto
		private String m_Serie = "";
		
		//para el tercer campo del archivo de texto
		private int m_Folio;
		
		//para el cuarto campo del archivo de texto
		private String m_NumeroAprobacion = "";

		//para el quinto campo del archivo de texto
		private String m_FechaHoraExpedicion = "";

		//para el sexto campo del archivo de texto
		private Decimal m_MontoOperacion;

		//para el séptimo campo del archivo de texto
		private Decimal m_MontoImpuesto;

		//para el octavo campo del archivo de texto
		private char m_EstadoComprobante = ' ';

		//para el noveno campo del archivo de texto
		private char m_EfectoComprobante = ' ';

		//para el décimo campo del archivo de texto
		private String[] m_Pedimento;

		//para el décimo-primer campo del archivo de texto
		private String[] m_FechaPedimento;

		//para el décimo-segundo campo del archivo de texto
		private String[] m_Aduana;

		//cuando el usuario crea una factura, se especifica el tipo de comprobante
		public Factura(){}

		/// <summary>
		/// Use this constructor. The parameterless one leaves the type Indefinido, and then setting
		/// NumeroAprobacion or FechaHoraExpedicion throws.
		/// </summary>
		public Factura(Comprobante tipoComprobante)
		{
			this.TipoComprobante = tipoComprobante;
		}

		public Comprobante TipoComprobante
		{
			get { return this.m_TipoComprobante; }
			set
			{
				this.m_TipoComprobante = value;
			}
		}

		/***********************************************
		 * VALIDACIONES DEL CONTENIDO DE LAS PROPIEDADES
		 ***********************************************/
		//atributo - campo 1 del archivo de texto
		public String Rfc
		{
			get { return this.m_Rfc; }
			set
			{
				if(!value.RfcLongitudValida())
					throw new Exception("El Rfc no es válido, debe contener 12 o 13 caracteres");

				if(!value.SonMayusculas())
					throw new Exception("El RFC debe componerse por caracteres en mayúsculas");

				if(value.ContieneCaracterPipe())
					throw new Exception("El RFC no debe contener el caracter \"|\"");

				this.m_Rfc = value;
			}
		}

		//atributo - campo 2 del archivo de texto
		public String Serie
		{
			get { return this.m_Serie; }
			set
			{
				// A blank or whitespace-only series is stored as given and skips all the checks.
				if(value.Trim().Length > 0)
				{
					if(value.Length > 10)
						throw new ArgumentException("La serie no puede contener más de 10 caracteres");

					if(!value.SonMayusculas())
						throw new ArgumentException("La serie debe componerse por caracteres en mayúsculas");

					if(value.ContieneCaracterPipe())
						throw new ArgumentException("La serie no debe contener el caracter \"|\"");
				}

				this.m_Serie = value;
			}
		}

		//atributo - campo 3 del archivo de texto
		public int Folio
		{
			get { return this.m_Folio; }
			set
			{
				// Zero is kept as the "not set" value, which FacturaValida checks for, so only 1
				// or higher is accepted.
				if(value < 1)
					throw new Exception("El Folio no es valido, debe ser mayor a 0");

				this.m_Folio = value;
			}
		}
		
		//atributo - campo 4 del archivo de texto
		public String NumeroAprobacion
		{
			get { return this.m_NumeroAprobacion; }
			set
			{
				//realizar validaciones del numero de aprobación
				this.ValidacionesNumeroAprobacion(value);
				this.m_NumeroAprobacion = value;
			}
		}

		//atributo - campo 5 del archivo de texto
		public String FechaHoraExpedicion
		{
			get { return this.m_FechaHoraExpedicion; }
			set
			{
				this.ValidacionesFechaHoraExpedicion(value);
				this.m_FechaHoraExpedicion = value;
			}
		}

		//atributo - campo 6 del archivo de texto
		public Decimal MontoOperacion
		{
			get { return this.m_MontoOperacion; }
			set
			{
				//validacion de negocio, los montos de operación no deben ser super elevados
				if(!(0 <= value && value <= 9999999999.99m))
					throw new Exception(String.Format("El monto de la operación es incorrecto, el rango válido va de {0}, hasta {1}", 0, 9999999999.99m));

				this.m_MontoOperacion = value;
			}
		}

		//atributo - campo 7 del archivo de texto
		public Decimal MontoImpuesto
		{
			get { return this.m_MontoImpuesto; }
			set
			{
				if(!(0 <= value && value <= 9999999999.99m))
					throw new Exception(String.Format("El monto del impuesto es incorrecto, el rango válido va de {0}, hasta {1}", 0, 9999999999.99m));

				this.m_MontoImpuesto = value;
			}
		}
		
		//atributo - campo 8 del archivo de texto
		public char EstadoComprobante
		{
			get { return this.m_EstadoComprobante; }
			set
			{
				//si value no es 0 (cancelado) ni 1 (vigente), no se acepta establecer la propiedad
				if((value.CompareTo('0') != 0) && (value.CompareTo('1') != 0))
					throw new Exception(String.Format("El estado del comprobante solo puede constar de los caracteres {0} cancelado y {1} vigente", "0", "1"));

				this.m_EstadoComprobante = value;
			}
		}
		
		//atributo - campo 9 del archivo de texto
		public char EfectoComprobante
		{
			get { return this.m_EfectoComprobante; }
			set
			{
				//si value es diferente de lo indicado, no acepta establecer la propiedad
				char[] caracteresEfectoComprobantePermitidos = new char[] { 'I', 'E', 'T' };
				
				// Only 'I', 'E' or 'T' are accepted, and lowercase letters are rejected.
				int indiceValorEsperado = Array.IndexOf(caracteresEfectoComprobantePermitidos, value);
				if(indiceValorEsperado == -1)
				{
					//convertir los caracteres a cadena para generar la lista de elementos esperados, ejm: I, E, T
					String caracteresCadena = ""; foreach(char c in caracteresEfectoComprobantePermitidos) caracteresCadena += c + ", ";
					caracteresCadena = caracteresCadena.Substring(0, caracteresCadena.Length - ", ".Length);

					throw new Exception(String.Format("El efecto de comprobante no es válido, deberá contener uno de los siguientes elementos {0}", caracteresCadena));
				}

				this.m_EfectoComprobante = value;
			}
		}

		//atributo - campo 10 del archivo de texto
		public String[] Pedimento
		{
			// Never returns null, so the writer and FacturaValida can read Length without a null
			// check.
			get
			{
				//si el arreglo se encuentra indefinido, se devuelve un arreglo vacio
				if(this.m_Pedimento == null)
					return new string[0];
				else
					return this.m_Pedimento;
			}
			// Values are stored unchecked. A pipe inside an item would break the line columns.
			set{ this.m_Pedimento = value; }
		}

		//atributo = campo 11 del archivo de texto
		public String[] FechaPedimento
		{
			get
			{
				//si el arreglo se encuentra indefinido, se devuelve un arreglo vacio
				if(this.m_FechaPedimento == null)
					return new string[0];
				else
					return this.m_FechaPedimento;
			}
			// Each date must be dd/MM/yyyy in es-MX. A null array throws when the loop runs.
			set
			{
				//realizar validaciones del arreglo de fechas
				this.ValidacionesFechaPedimento(value);
				this.m_FechaPedimento = value;
			}
		}

		//atributo = campo 12 del archivo de texto
		public String[] Aduana
		{
			get
			{
				//si el arreglo se encuentra indefinido, se devuelve un arreglo vacio
				if(this.m_Aduana == null)
					return new string[0];
				else
					return this.m_Aduana;
			}
			set{ this.m_Aduana = value; }
		}

		//método para devolver los valores por defecto en los atributos
		public void Limpiar()
		{
			// This writes the fields directly and skips the setters, so the cleared values can
			// break setter rules, for example Folio 0. TipoComprobante is not reset.
			this.m_Rfc = "";
			this.m_Serie = "";
			this.m_Folio = 0;
			this.m_NumeroAprobacion = "";
			this.m_FechaHoraExpedicion = "";
			this.m_MontoOperacion = 0;
			this.m_MontoImpuesto = 0;
			this.m_EstadoComprobante = ' ';
			this.m_EfectoComprobante = ' ';
			this.m_Pedimento = new String[0];
			this.m_FechaPedimento = new String[0];
			this.m_Aduana = new String[0];
		}

		private void ValidacionesFechaPedimento(String[] fechaHora)
		{
			foreach(String fecha in fechaHora)
			{
				//validar si la fecha sin hora está correcta
				if(!this.FechaSinHoraCorrecta(fecha))
					throw new Exception("El formato de la fecha de pedimento no es correcto");
			}
		}

		private bool FechaSinHoraCorrecta(String fecha)
		{
			DateTime tempFecha; bool result;
			result = DateTime.TryParseExact(fecha, "dd/MM/yyyy", this.ci, DateTimeStyles.None, out tempFecha);

			return result;
		}

		private void ValidacionesFechaHoraExpedicion(String fechaHora)
		{
			//validaciones que son independientes al tipo de factura

			//la longitud debe ser de 19 caracteres
			if(fechaHora.Length != 19)
				throw new Exception("La longitud de fecha no es correcta");

			//no debe contener el caracter de la tubería
			if(fechaHora.ContieneCaracterPipe())
				throw new Exception("La fecha y hora de expedición no debe contener el caracter \"|\"");

			//comprobante digital: fecha debe cumplir
			String formatoFecha = "";
			switch (this.TipoComprobante)
			{
				case Comprobante.Indefinido:
					//no se ha establecido un tipo de comprobante
					throw new Exception("Establezca el tipo de comprobante");
				
				case Comprobante.Digital:
					formatoFecha = "dd/MM/yyyy HH:mm:ss";
					break;

				case Comprobante.Impreso:
					// The "00:00:00" part is literal text, so a printed document must have a
					// midnight time. Example: "05/03/2024 00:00:00".
					formatoFecha = "dd/MM/yyyy 00:00:00";
					break;

				default:
					// Only reached for an enum value that is not defined. The process ends at once
					// with no exception.
					Environment.FailFast("Error en la implementación del enumerativo de tipo de comprobante");
					break;
			}

			DateTime tempFecha; bool result;
			result = DateTime.TryParseExact(fechaHora, formatoFecha, ci, DateTimeStyles.None, out tempFecha);
			if(!result)
				throw new Exception("El formato de la fecha no es correcto, para comprobantes fiscales digitales " +
					"deberá ser \"dd/MM/yyyy HH:mm:ss\", para comprobantes impresos deberá ser \"dd/MM/yyyy 00:00:00\"");
		}

		private void ValidacionesNumeroAprobacion(String numeroAprobacion)
		{
			//numero de aprobacion esta en blanco o solo son espacios
			if(numeroAprobacion.Trim().Length == 0)
				throw new ArgumentException("Se requiere del Número de Aprobación");

			//si el numeroAprobacion contiene pipe, lanzar excepción
			if(numeroAprobacion.ContieneCaracterPipe())
				throw new Exception("El número de aprobación no debe contener el caracter \"|\"");

			//en este parte se evalua el número de aprobación de acuerdo a lo establecido en el tipo
			//de comprobante fiscal que sea por Default se inicializa desde la propiedad TipoComprobante. Nota:
			//cuando la creación del objeto Factura se haga por el constructor por default, se arroja la excepción
			//y recomienda al usuario que primero se establezca el tipo de factura
			switch (this.TipoComprobante)
			{
				case Comprobante.Indefinido:
					//no se ha establecido un tipo de comprobante
					throw new Exception("Establezca el tipo de comprobante");

				case Comprobante.Digital:
					int anio;
					// A digital approval number is 4 to 14 characters, and the first four must
					// parse as an integer. Example: "2024123" passes. Note that int.TryParse also
					// accepts a leading sign or whitespace.
					bool esAnio = numeroAprobacion.Length >= 4 && int.TryParse(numeroAprobacion.Substring(0, 4), out anio);
					if(!esAnio)
						throw new Exception(String.Format("Los primeros {0} caracteres de un comprobante digital deben corresponder a un año", 4));

					if(numeroAprobacion.Length > 14)
						throw new Exception("El número de aprobación, no debe ser mayor a " + 14.ToString() +
							" caracteres en comprobantes digitales");
					break;

				case Comprobante.Impreso:
					if(numeroAprobacion.Length > 10)
						throw new Exception("El número de aprobación, no debe ser mayor a " + 10.ToString() +
							" caracteres en comprobantes impresos");
					break;

				default:
					Environment.FailFast("Error en la implementación del enumerativo de tipo de comprobante");
					break;
			}
		}
	}
}
