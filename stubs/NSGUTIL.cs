// Stand-in for NSGUTIL, the suite's own company-locating library (not in this repository).
// Only what 002 ActualizarZalterioLite calls: Util.LocalizaEMpresa(ref empresa, ref direc,
// ref sucursal, ref comun, ref login), read from the suite's settings key
// HKCU\SOFTWARE\TELROLIA\Contanet_Gestion\Settings (values Empresa, Direc, Sucursal, Comun, Login).
using Microsoft.Win32;

namespace NSGUTIL
{
	public class Util
	{
		/// <summary>
		/// A missing key or value leaves that string empty and the company number 0.
		/// </summary>
		public void LocalizaEMpresa(ref short Empresa, ref string Direc, ref string Sucursal, ref string Comun, ref string Login)
		{
			Empresa = 0;
			Direc = "";
			Sucursal = "";
			Comun = "";
			Login = "";
			using (var registryKey = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\TELROLIA\Contanet_Gestion\Settings")) {
				if (registryKey != null) {
					short.TryParse(Read_Value(registryKey, "Empresa"), out Empresa);
					Direc = Read_Value(registryKey, "Direc");
					Sucursal = Read_Value(registryKey, "Sucursal");
					Comun = Read_Value(registryKey, "Comun");
					Login = Read_Value(registryKey, "Login");
				}
			}
		}

		string Read_Value(RegistryKey registryKey, string key)
		{
			string Var_Reg = "";
			object myReg = registryKey.GetValue(key);
			if (!(myReg == null)) {
				Var_Reg = myReg.ToString();
			}
			return Var_Reg;
		}
	}
}
