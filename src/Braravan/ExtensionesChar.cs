using System;
using System.Collections.Generic;
using System.Linq;

namespace Braravan
{
	//métodos de extensión para el tipo de datos char
	internal static class ExtensionesChar
	{
		//determina si un esquema de factura es válido en base a la lista proporcionada
		public static bool EsquemaValido(this Char caracter, out String mensajeError)
		{
			//arreglo de esquemas
			List<Char> _esquemas = new List<Char>{'1','2'};

			//si no se encuentra el esquema en la lista, lanzar una excepcion mas adaptada al código de invocación
			if(!_esquemas.Contains(caracter))
			{
				// Builds the message "1, 2" from the allowed list, so adding a scheme to the list
				// also adds it to the message.
				String _esquemasEsperados = "";
				foreach(Char item in _esquemas)
					_esquemasEsperados = _esquemasEsperados + item + ", ";
				
				_esquemasEsperados = _esquemasEsperados.Substring(0, _esquemasEsperados.Length - ", ".Length);
				mensajeError = String.Format("El Número de Esquema debe ser uno de los siguientes caracteres {0}", _esquemasEsperados);
				return false;
			}
			else
			{
				//valor correcto
				mensajeError = "";
				return true;
			}
		}
	}
}
