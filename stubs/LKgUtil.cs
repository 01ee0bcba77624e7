// Stand-in for LKgUtil, the suite's own company-locating library (not in this repository).
// Only what 001 Actualizar calls: LkGutil.LocalizaEmpresa() and its Values (DirEX, Registro,
// Version), read from the suite's settings key HKCU\SOFTWARE\TELROLIA\Contanet_Gestion\Settings
// (values Direx, Register, Version), where JalviRen.RegEdit reads the registration number.
using Microsoft.Win32;

namespace LKgUtil
{
	public class LkGutil
	{
		public class Values
		{
			public string DirEX { get; set; } = "";
			public string Registro { get; set; } = "";
			public string Version { get; set; } = "";
		}

		/// <summary>
		/// A missing key or value leaves that value as an empty string.
		/// </summary>
		public Values LocalizaEmpresa()
		{
			var values = new Values();
			using (var registryKey = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\TELROLIA\Contanet_Gestion\Settings")) {
				if (registryKey != null) {
					values.DirEX = Read_Value(registryKey, "Direx");
					values.Registro = Read_Value(registryKey, "Register");
					values.Version = Read_Value(registryKey, "Version");
				}
			}
			return values;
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
