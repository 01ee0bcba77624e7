/*
 * Holds process-wide static settings (GB, GBPR), pads client codes, reads and writes string values
 * under HKEY_CURRENT_USER\SOFTWARE\TELROLIA, and filters keystrokes for TextBoxes. RegEdit builds
 * a key path from a program name and a section. Read_Registry falls back to an empty string on any
 * failure, while Save_Registry creates the key if needed and lets exceptions through. Lkutil.PantX
 * is called per key press with a mode code and returns a flag for each key.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows;
using Microsoft.VisualBasic;
using Microsoft.Win32;

namespace JalviRen
{
    class GB
    {
		public static string DBformat = ".nsd";
		/// <summary>
		/// Each property below wraps one of these public fields, so setting either the field or the
		/// property changes the same shared value.
		/// </summary>
		public static string _direc = string.Empty;
		public static string _comun = string.Empty;
		public static string _direx = string.Empty;
		public static string _namem = string.Empty;
		public static int _doit = 0;
		public static string MsgError { get; set; }
		public static string MsgError2 { get; set; }
		public static int MsgAnswer { get; set; }

		public static string LicenciaZalterio { get; set; }

		public static string Direc {
			get {
				return _direc;
			}

			set {
				_direc = value;
			}
		}

		public static string Direx {
			get {
				return _direx;
			}

			set {
				_direx = value;
			}
		}

		public static string Namem {
			get {
				return _namem;
			}

			set {
				_namem = value;
			}
		}

		public static string Comun {
			get {
				return _comun;
			}

			set {
				_comun = value;
			}
		}

		public static int Doit {
			get {
				return _doit;
			}

			set {
				_doit = value;
			}
		}
	}
}

namespace JalviRen
{
	class GBPR
	{

		public static string CodigoCliente { get; set; }
		public static string FicheroCodigoAutorizado { get; set; }
		public static string CodigoAutorizadoPredeterminado { get; set; }

		public static string ResultVisualiza { get; set; }
		/// <summary>
		/// The setters replace the list object, so code that kept a reference to the old list does
		/// not see later contents.
		/// </summary>
		public static List<string> _Filterdat = new List<string>();
		public static List<string> _Filtercomplete = new List<string>();

		public static List<string> Filterdat {
			get {
				return _Filterdat;
			}

			set {
				_Filterdat = value;
			}
		}

		public static List<string> Filtercomplete {
			get {
				return _Filtercomplete;
			}

			set {
				_Filtercomplete = value;
			}
		}
	}
}

namespace JalviRen
{
	class GBbas
	{

		/// <summary>
		/// Returns "" for null or for exactly 10 characters, which is tested before the dots are
		/// removed. Otherwise it strips every dot, pads the digits on the left with zeros to 8 and
		/// prefixes "43": "12.34" gives "1234" and then "4300001234". After dot removal, more than
		/// 8 characters makes PadLeft get a negative count and throw ArgumentOutOfRangeException.
		/// </summary>
		public static string Rellena_CodigoCliente(string datoscliente)
		{
			if(datoscliente == null) {
				return "";
			}

			if((datoscliente.Length == 10)) {
				return "";
			}
			datoscliente = Microsoft.VisualBasic.Strings.Replace(datoscliente, ".", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
			if(datoscliente == null) {
				return "";
			} else if((datoscliente.Length > 0)) {
				char Caract = '0';
				string Rellena = "";
				Rellena = "43" + Rellena.PadLeft(8 - datoscliente.Length, Caract) + datoscliente;
				return Rellena;
			}
			// Reached only when the string is empty after the dots are removed.
			return datoscliente;
		}

	}

}

namespace JalviRen
{
	class RegEdit
	{

		/// <summary>
		/// Opens HKCU\SOFTWARE\TELROLIA\&lt;program&gt;\&lt;section&gt; read-only and returns "" if
		/// the key or value is missing or if anything throws.
		/// </summary>
		public string Read_Registry(string key, string Section = null, string Default = null, string Program = null)
		{
			string Var_Reg = "";
			var Seccion = "Settings";
			var Programa = "Contanet_Gestion";

			if (Section != null) {
				Seccion = Section;
			}

			// Passing a program clears the section, so Section is ignored. For example,
			// ("Company", null, null, "AsistenciaOnLine") reads under
			// SOFTWARE\TELROLIA\AsistenciaOnLine\.
			if(Program != null) {
				Programa = Program;
				Seccion = "";
			}
			try {
				var registryKey = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\TELROLIA\" + Programa + "\\" + Seccion);
				if (registryKey != null) {
					object myReg = registryKey.GetValue(key);
					if (!(myReg == null)) {
						Var_Reg = myReg.ToString();
					}
					registryKey.Close();
				}
			} catch {
			}
			return Var_Reg;
		}

		/// <summary>
		/// Uses the same path rules as Read_Registry. CreateSubKey opens the key or creates it, and
		/// the value is always written as a string; registry errors are not caught here.
		/// </summary>
		public void Save_Registry(string key, string Value, string Section = null, string Default = null, string Program = null)
		{
			var Seccion = "Settings";
			var Programa = "Contanet_Gestion";
			if (Section != null) {
				Seccion = Section;
			}
			if (Program != null) {
				Programa = Program;
				Seccion = "";
			}
			if (Registry.CurrentUser.GetValue(@"SOFTWARE\TELROLIA\" + Programa + "\\" + Seccion, key) == null) {
				RegistryKey Registro0 = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\TELROLIA\" + Programa + "\\" + Seccion);
				Registro0.SetValue(key, Value);
				Registro0.Close();
			} else {
				RegistryKey Registro = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\TELROLIA\" + Programa + "\\" + Seccion);
				Registro.SetValue(key, Value);
				Registro.Close();
			}
		}
	}
}

namespace JalviRen
{
	public class Lkutil
	{
		/// <summary>
		/// Handles one key press. keyascii must be non-empty, because only its first character code
		/// is used. tipo 90 is time entry, 5 is date entry and 0 is plain text with a length limit;
		/// any other tipo returns false.
		/// </summary>
		public bool PantX(Control ctrl, int tipo, int lgth, string keyascii)
		{
			int Cuan = 0;
			int SelectQty = 0;
			int T = 0;
			string V = "";

			switch(tipo) {
				case 90: //Time
					var ascii = Microsoft.VisualBasic.Strings.Asc(keyascii);
					if(ascii == 8) {
						return true;
					}
					if(!(ascii >= Microsoft.VisualBasic.Strings.Asc("0") & ascii <= Microsoft.VisualBasic.Strings.Asc("9"))) {
						System.Console.Beep();
						return true;
					}
					// The caret and text are read only when the control's type is exactly TextBox;
					// otherwise T stays 0 and V stays "".
					switch(ctrl.GetType().ToString()) {
						case "System.Windows.Controls.TextBox":
							T = (ctrl as TextBox).SelectionStart;
							V = (ctrl as TextBox).Text.Trim();
							break;
					}
					// With the caret at 2 or 5 a ":" is appended and the caret moved after it, so
					// typing 1,2 at caret 2 yields "12:" with the caret at 3.
					if(T == 2 || T == 5) {
						V += ":";
						(ctrl as TextBox).Text = V.Trim();
						(ctrl as TextBox).SelectionStart = T + 1;
					}
					// When the caret has reached lgth the key is refused with a beep.
					if((T == lgth)) {
						System.Console.Beep();
						return true;
					}
					return false;
				case 5: //Fecha
					var ascii3 = Microsoft.VisualBasic.Strings.Asc(keyascii);
					switch(ascii3) {
						case 76:
						case 82:
							return false;
						case 8:
							return true;
						default:
							if((ascii3 >= Microsoft.VisualBasic.Strings.Asc("0") & ascii3 <= Microsoft.VisualBasic.Strings.Asc("9"))) {
								switch(ctrl.GetType().ToString()) {
									case "System.Windows.Controls.TextBox":
										T = (ctrl as TextBox).SelectionStart;
										V = (ctrl as TextBox).Text.Trim();
										break;
								}
								// Same separator rule as time mode, using "/", and here the key
								// then returns false at once.
								if((T == 2 || T == 5)) {
									V += "/";
									(ctrl as TextBox).Text = V.Trim();
									(ctrl as TextBox).SelectionStart = T + 1;
									return false;
								}
								// Once eight or more characters are present the text is parsed as
								// a date; if parsing fails, the box is cleared, and either way
								// true is returned.
								if(V.Trim().Length >= 8) {
									try {
										DateTime.Parse(V.Trim());
									} catch {
										System.Windows.MessageBox.Show("Fecha no válida");
										(ctrl as TextBox).Text = "";
										(ctrl as TextBox).SelectionStart = 0;
									}
									return true;
								}
								return false;
							} else {
								// Any other key beeps when the text minus the selection has
								// already reached lgth, and returns true in every case.
								Cuan = (ctrl as TextBox).Text.Trim().Length;
								SelectQty = (ctrl as TextBox).SelectionLength;
								if(!(Cuan - SelectQty < lgth)) {
									System.Console.Beep();
								}
								return true;
							}
					}

				case 0:
					var ascii1 = Microsoft.VisualBasic.Strings.Asc(keyascii);
					switch(ascii1) {
						case 8:
						case 76:
						case 82:
							return false;
						default:
							V = (ctrl as TextBox).Text;
							Cuan = (ctrl as TextBox).Text.Trim().Length;
							SelectQty = (ctrl as TextBox).SelectionLength;
							// Example: with lgth 10 and 10 characters typed, 10 - 0 is not below
							// 10, so it beeps and returns true; with 2 characters selected, 8 < 10
							// and it returns false.
							if(!(Cuan - SelectQty < lgth)) {
								System.Console.Beep();
								return true;
							}
							return false;
					}
			}
			return false;

		}
	}
}
