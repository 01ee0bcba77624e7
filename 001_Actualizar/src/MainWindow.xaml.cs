/*
 * Shows a list of improvements downloaded from a server and, for the row the user picks, downloads
 * that version's setup executable into the user's Downloads folder. Control runs from the
 * constructor through ConfiguracionGeneral, which loads the install folder and fills the grid,
 * then from the button click to DescargandoActualizacion. When the download completes, CerrandoAPP
 * ends running programs from the install folder, starts the setup and closes this window. The
 * folder in _direx must be set by ConfiguracionGeneral before CerrandoAPP scans it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics;
using System.Windows;
using System.Data;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.ComponentModel;


namespace Actualizar
{
    /// <summary>
    /// Lógica de interacción para MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Install folder taken from DirEX in ConfiguracionGeneral; CerrandoAPP lists its files and
        /// matches process paths against it.
        /// </summary>
        string _direx = "";
        /// <summary>
        /// Prefix only: the row's version and ".exe" are appended, so version 210 gives
        /// setup210.exe.
        /// </summary>
        string uriSetup = "https://downloads.example/assets/downloads/setup";
        string uriMejora = "https://downloads.example/assets/downloads/mejora.txt";

        public MainWindow()
        {
            InitializeComponent();
            ConfiguracionGeneral();
        }

        void ConfiguracionGeneral()
        {
            //Recibiendo al inicio el Procedimiento
            var lk = new LKgUtil.LkGutil();
            LKgUtil.LkGutil.Values values = lk.LocalizaEmpresa();
            _direx = values.DirEX;

            // Registro and Version come from the same values object as DirEX.
            lblMyVersion.Content = "Registro: " + values.Registro + ". Versión: " + values.Version;

            imgRueda.Visibility = Visibility.Hidden;

            DescargandoListaMejora();
        }

        async void CerrandoAPP(string ejecutable)
        {
            imgRueda.Visibility = Visibility.Visible;
            imgRueda.Spin = true;
            lblProceso.Content = "Cerrando Aplicaciones";

            // The process scan runs off the UI thread; the spinner and label are reset only after
            // it finishes.
            await Task.Run(() =>
            {
                List<String> fileList = new List<string>();

                string[] files = Directory.GetFiles(_direx);
                foreach (string p in files)
                {
                    //Verificando archivos a concatenar para cerrar sus proceso
                    string nombre = p.ToLower();
                    bool cerrar = false;
                    // Any name containing ".exe" counts, except names containing "remote" or
                    // "actualizar.exe", which are left running.
                    if (nombre.Contains(".exe"))
                    { cerrar = true;
                        if (nombre.Contains("remote")) { cerrar = false; }
                        if (nombre.Contains("actualizar.exe")) { cerrar = false; }
                    }

                    if (cerrar)
                    {
                        // Stores the name relative to _direx in lower case; it is joined back to
                        // the folder for the comparison below.
                        fileList.Add(p.Replace (_direx + "\\","").ToLower());
                    }
                }

                foreach (Process item in Process.GetProcesses())
                {
                    // Reading MainModule can throw for some processes; the catch skips that
                    // process and moves on to the next.
                    try
                    {
                        foreach (string s in fileList)
                        {
                            String nameexe = item.MainModule.FileName.ToLower();

                            // Compares full lower-cased paths, so a program of the same name in
                            // another folder is not killed.
                            if (nameexe == Path.Combine(_direx, s).ToLower())
                            {
                                item.Kill();
                                item.WaitForExit();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine(ex.Message);
                    }
                }
            });

            imgRueda.Visibility = Visibility.Hidden;
            imgRueda.Spin = false;
            lblProceso.Content = "";

            // Starts the setup and closes this window only if the downloaded file exists;
            // otherwise it shows an error.
            if (File.Exists(ejecutable))
            {
                Process.Start(ejecutable);
                Close();
            }
            else
            {
                MessageBox.Show("No se localiza la actualización", "Atención", MessageBoxButton.OK, MessageBoxImage.Error);
            }


        }
        async void DescargandoListaMejora()
        {
            //Llenando datatable con la lista de mejoras descargada
            string mejora = string.Empty;

            DataTable dt = new DataTable();
            dt.Columns.Add("fecha");
            dt.Columns.Add("modulo");
            dt.Columns.Add("mejora");
            dt.Columns.Add("descarga");

            using (WebClient client = new WebClient())
            {
                // The text is decoded with code page 1252 before it is parsed.
                client.Encoding = System.Text.Encoding.GetEncoding(1252);
                try
                {
                    mejora = await client.DownloadStringTaskAsync(uriMejora);
                }
                catch (WebException ex)
                {
                    MessageBox.Show(ex.Message, "Atención", MessageBoxButton.OK, MessageBoxImage.Error);
                    // On a download error the grid stays empty.
                    return;
                }
            }

            string[] listamejoras = mejora.Split('\n');
            string versionlista = "";
            string fechalista = "";
            foreach (string line in listamejoras)
            {
                // Header lines set the version and date stamped on every improvement row that
                // follows, until the next header.
                if (line.Contains("Ver..."))
                {
                    // The version is characters 6 to 15, trimmed, and the date is everything from
                    // character 17.
                    versionlista = line.Substring(6,10).Trim();
                    fechalista = line.Substring(17).Trim();     
                }
                if (line.Contains("<b>"))
                {
                    // For "<b>Ventas</b> nuevo informe" the module is "Ventas" and the improvement
                    // is "nuevo informe".
                    string mejoralista = line.Substring(line.IndexOf("</b>") + 4).Trim();
                    string modulo = line.Substring(line.IndexOf("<b>") + 3);
                    modulo = modulo.Substring(0, modulo.IndexOf("</b>")).Trim();
                    dt.Rows.Add(fechalista, modulo, mejoralista, versionlista);
                }
            }

            clGrid.ItemsSource = dt.AsDataView();


        }
        async void DescargandoActualizacion()
        {
            String versionEXE = "";
            String localPath = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + "\\Downloads";

            // With several rows selected, the last one visited supplies the version.
            foreach (DataRowView dr in clGrid.SelectedItems)
            {
                versionEXE = dr.Row["descarga"].ToString();
            }
            if (String.IsNullOrEmpty(versionEXE)) return;
            // The version becomes part of a file name, so values with invalid file-name characters
            // stop here.
            if (versionEXE.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) return;

            //Abriendo la barra
            barraP.Visibility = Visibility.Visible;
            lblProceso.Content = "Descargando Actualización";

            using (WebClient client = new WebClient())
            {
                //Evento de progreso de la barra
                client.DownloadProgressChanged += new DownloadProgressChangedEventHandler((sender, e) =>
                {
                    barraP.Value = e.ProgressPercentage;
                });

                //Fin de bajar la descarga de la barra
                client.DownloadFileCompleted += new AsyncCompletedEventHandler((sender, e) =>
                {
                    barraP.Value = 0;
                    barraP.Visibility = Visibility.Hidden;
                    lblProceso.Content = "";
                    // A failed download returns before CerrandoAPP, so no program is closed.
                    if (e.Error != null)
                    {
                        MessageBox.Show(e.Error.Message, "Atención", MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // Rebuilds the same path the download was written to, so CerrandoAPP checks
                    // and starts that file.
                    String filelocal = localPath + "\\setup" + versionEXE + ".exe";
                    this.CerrandoAPP(filelocal);
                });

                //Descargando archivo 
                string filelocal = localPath + "\\setup" + versionEXE + ".exe";
                client.DownloadFileAsync(new Uri(this.uriSetup + versionEXE + ".exe"), filelocal);
            }
        }

        private void botVersion_Click(object sender, RoutedEventArgs e)
        {
            DescargandoActualizacion();
        }
    }

}
