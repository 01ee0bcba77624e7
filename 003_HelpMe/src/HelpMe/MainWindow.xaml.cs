/*
 * Collects a technical-assistance request from the form, checks it and posts it as JSON to a
 * remote API, remembering the contact fields in the current user's registry. The constructor
 * prefills those fields through CargaRegistros. Clicking send runs SendData, which checks for a
 * repeat, validates, builds a JalviRen.DatosAsistenciaERP and posts it, and then GrabaRegistros
 * saves the fields. ordenMandada and RepeatList carry the last successful request from one click
 * to the next, so the same reason cannot be sent twice in a row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using Microsoft.Win32;
using System.Net.Http;
using Newtonsoft.Json;


namespace HelpMe
{
	public partial class MainWindow : Window
    {
		
		/// <summary>
		/// Base address; SendData appends "Asistencia/PostNecesitoAyuda" to it.
		/// </summary>
		string myUrl = @"http://assistance-server.example/TechAPI/api/";
		
		/// <summary>
		/// Set only after a request is accepted with 200 OK, so the repeat check is skipped until
		/// the first success.
		/// </summary>
		bool ordenMandada = false;

		/// <summary>
		/// Holds at most one item, the last request that was sent successfully.
		/// </summary>
		List<JalviRen.DatosAsistenciaERP> RepeatList = new List<JalviRen.DatosAsistenciaERP>();

		public MainWindow()
        {
            InitializeComponent();
			CargaRegistros();
        }


		/// <summary>
		/// Checks the fields in a fixed order and stops at the first failure, showing a message and
		/// focusing that field.
		/// </summary>
		private bool TestDatosIsOK()
		{
			if(!this.clEmail.ToString().Contains("@")) {
				MessageBox.Show("No hay email correcto en la información");
				this.clEmail.Focus();
				return false;
			}

			if(string.IsNullOrEmpty(this.clEmpresa.Text)) {
				MessageBox.Show("Ponga el nombre de su empresa en el apartado empresa ");
				this.clEmpresa.Focus();
				return false;
			}

			if(string.IsNullOrEmpty(this.clContacto.Text)) {
				MessageBox.Show("Indique con quien debemos tratar esta solicitud de ayuda");
				this.clContacto.Focus();
				return false;
			}

			if(string.IsNullOrEmpty(this.clMotivo.Text)) {
				MessageBox.Show("Debe especificar el motivo por el que solicita asistencia ténica");
				this.clMotivo.Focus();
				return false;
			}

			return true;

		}

		private async Task<bool> TestSiEsMismaOrden()
		{
			if(this.RepeatList.Count>0) {
				// Only the reason text is compared, exactly and case-sensitively, after trimming
				// the current input; changing any other field does not make the request count as
				// new.
				if(this.RepeatList[0].Motivo.Equals(this.clMotivo.Text.Trim())) {
					MessageBox.Show("Ya esta orden ha sido enviada. No necesita enviarla de nuevo","NOTA",MessageBoxButton.OK,MessageBoxImage.Hand);
					return await Task.FromResult(true);
				}
			}

			return await Task.FromResult(false);
		}

		private async Task<bool> SendData()
		{
			
			// The repeat check runs before validation, so a resend of the same reason is refused
			// even if other fields are now invalid.
			if(this.ordenMandada) {
				bool esigual = await TestSiEsMismaOrden();
				if(esigual) {
					return false;
				}
			}

			string opttipo = "";
			string numeroSerie = "";
			JalviRen.RegEdit reg = new JalviRen.RegEdit();
			// With no section or program given, this reads the key under
			// SOFTWARE\TELROLIA\Contanet_Gestion\Settings and gets "" if it is missing.
			numeroSerie = reg.Read_Registry("Register");

			// If no option is checked the type stays "", and if several are checked the last one
			// tested wins.
			if(optConsulta.IsChecked == true) {
				opttipo = "1";
			}
			if(optSugerencia.IsChecked == true) {
				opttipo = "2";
			}
			if(optIncidencia.IsChecked == true) {
				opttipo = "3";
			}

			string responderpor = "";
			if(optXTelefono.IsChecked == true) {
				responderpor = "1";
			}
			if(optXEmail.IsChecked == true) {
				responderpor = "2";
			}

			if(!TestDatosIsOK()) return false;

			JalviRen.DatosAsistenciaERP datosAsistencia = new JalviRen.DatosAsistenciaERP() {

				AtenderMediante = responderpor,
				GrupoAsistencia = "G",
				TipoAsistencia = opttipo,
				Company = clEmpresa.Text.Trim(),
				Contacto = clContacto.Text.Trim(),
				Email = clEmail.Text.Trim(),
				Motivo = clMotivo.Text.Trim(),
				NumeroSerie = numeroSerie,
				Telefono = clTelefono.Text.Trim()


			};

			var result = false;
			string url = myUrl + "Asistencia/PostNecesitoAyuda";
			var json = JsonConvert.SerializeObject(datosAsistencia);

			HttpClient httpClient = new HttpClient();
			var content = new StringContent(json, System.Text.Encoding.UTF8, "application/json");
			var response = await httpClient.PostAsync(url, content);
			// Any status other than 200 returns false with no message to the user.
			if(response.StatusCode == System.Net.HttpStatusCode.OK) {
				MessageBox.Show("La orden ha sido enviada con Exito. En breve el servicio técnico se pondrá en contacto con usted","Nota Informativa",MessageBoxButton.OK,MessageBoxImage.Information);
				result = true;
			}
			response.Dispose();
			httpClient.Dispose();

			if(result) {

				// RepeatList is replaced so it holds only the request just sent, which is what
				// TestSiEsMismaOrden reads next time.
				if(this.RepeatList.Count > 0) {
					this.RepeatList.Clear();
					this.RepeatList = new List<JalviRen.DatosAsistenciaERP>();
				}
				this.RepeatList.Add(datosAsistencia);
				this.ordenMandada = true;

			}
			return await Task.FromResult(result);
		}

		private void GrabaRegistros()
		{
			var reg = new JalviRen.RegEdit();
			reg.Save_Registry("Company",clEmpresa.Text,null,null,"AsistenciaOnLine");
			reg.Save_Registry("Contact Company",clContacto.Text,null,null,"AsistenciaOnLine");
			reg.Save_Registry("Email Company",clEmail.Text,null,null,"AsistenciaOnLine");
			reg.Save_Registry("Phone Company",clTelefono.Text,null,null,"AsistenciaOnLine");
		}

		private void CargaRegistros()
		{
			var reg = new JalviRen.RegEdit();
			clEmpresa.Text = reg.Read_Registry("Company",null,null,"AsistenciaOnLine");
			clContacto.Text = reg.Read_Registry("Contact Company",null,null,"AsistenciaOnLine");
			clEmail.Text = reg.Read_Registry("Email Company",null,null,"AsistenciaOnLine");
			clTelefono.Text = reg.Read_Registry("Phone Company",null,null,"AsistenciaOnLine");
		}


		private void botCancelar_Click(object sender, RoutedEventArgs e)
		{
			this.Close();
		}

		private async void botEnviar_Click(object sender, RoutedEventArgs e)
		{

			try {
				await SendData();
			} catch(Exception ex) when(ex is HttpRequestException || ex is TaskCanceledException) {
				MessageBox.Show("No se ha podido enviar la orden: " + ex.Message,"Atención",MessageBoxButton.OK,MessageBoxImage.Error);
			}
			// Contact details are saved even when validation or sending fails.
			GrabaRegistros();

		}
	}
}
