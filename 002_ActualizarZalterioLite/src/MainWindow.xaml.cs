/*
 * Runs one task chosen by the command line and then closes the window. When the window is
 * initialized, the registry number is read first, because every FTP path uses it, and then
 * LeerCommand dispatches on the first argument. The sales and inventory modes list an FTP folder,
 * then download each file into a local folder and delete the remote copy. The payments mode
 * downloads a single XML file. The signature mode opens a dialog. The PDF mode reads a base64
 * signature from database files, saves it as a PNG, and writes a copy of a PDF with an extra
 * signed page. The FTP helpers share the credential fields and ftpPasiveMode, which the
 * constructor takes from an INI file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows;
using System.Windows.Media.Imaging;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using NetFile;
using JalviRen;
using System.Threading.Tasks;
using System.Runtime.InteropServices;
using NSGUTIL;
using ActualizarZalterioLite.Globales;

namespace ActualizarZalterioLite
{
    /// <summary>
    /// Lógica de interacción para MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Base of every remote path, which is built as WebFtp + CarpetaWebFTP + numeroRegistro +
        /// "/" + subfolder, so both parts need their trailing slash.
        /// </summary>
        public string WebFtp = "ftp://files.example/";
        public string CarpetaWebFTP = "downloadsDroid/";
        /// <summary>
        /// Set in Window_Initialized before LeerCommand runs; if it stays empty, the URLs contain a
        /// double slash such as "downloadsDroid//Pedidos/".
        /// </summary>
        public string numeroRegistro = "";
        public string Desctipooperacion = "";
        /// <summary>
        /// Holds a folder ending in a backslash for the list downloads, but the full local file
        /// path in the cobrosventas case.
        /// </summary>
        public string FolderDroid = "";
        public string nameUser = "FTP_USER";
        public string passUser = "FTP_PASSWORD";
        public string ficheroDown = "";
        public string rutaPDF = "";
        public string tipo = "";
        public string doc = "";
        public string comun = "";
        /// <summary>
        /// Copied to UsePassive on every FTP request; starts true and is turned off only by the INI
        /// setting.
        /// </summary>
        bool ftpPasiveMode = true;
        /// <summary>
        /// Written only to true, inside the Dispatcher.Invoke lambda in CrearPDFconFirma, and
        /// checked after Invoke returns; each run performs a single task.
        /// </summary>
        bool tengoError = false;    // la intencón en cambiar la variable dentro de un disptacher



        public MainWindow()
        {
            InitializeComponent();
            ConfiguracionGeneral();
        }



        #region Miembros privados
        /// <summary>
        ///  Leemos parámetros generales
        /// </summary>
        private void ConfiguracionGeneral()
        {
            NSGUTIL.Util CtlUti = new Util();
            string Direc = "";
            string Comun = "";
            string Sucursal = "";
            string Login = "";
            short error = 0;

            // Fills Direc and Comun by reference; only those two are used here, to locate the INI
            // file.
            CtlUti.LocalizaEMpresa(ref error, ref Direc, ref Sucursal, ref Comun, ref Login);

            // For example, Direc "C:\Emp" and Comun "01" give "C:\Emp\ges00net01.ini".
            string fileIniControl = Direc + @"\ges00net" + Comun + ".ini";
            IniFile ini = new IniFile(fileIniControl);

            string ftpPasivoZalterio = ini.Read("ch_ftpPasivoZalterio", "conectividadzalterio");
            // Only the exact text "1" disables passive mode; any other value, empty included,
            // keeps the default true.
            if (ftpPasivoZalterio.Equals("1"))
            {   //1-> no deseo modo pasivo; en base de datos esta condición esta al revés
                ftpPasiveMode = false;
            }

        }


        /// <summary>
        /// Leemos el comand line de la app, para hacer una tarea u otra
        /// </summary>
        private async void LeerCommand()
        {
            string convertFolderDroid = "";
            // Index 0 is the program path, so the operation name is at index 1 and its parameters
            // start at index 2.
            string[] textcommand = Environment.GetCommandLineArgs();

            if (textcommand.Count() > 1)
            {

                // An operation name that matches no case runs nothing, and the window then stays
                // open until its button closes it.
                switch (textcommand[1])
                {

                    case "pedidosventas":
                    case "facturasventas":
                        Desctipooperacion = "Ventas";
                        LbltipoProceso.Content = Desctipooperacion;
                        // A "%" in the argument becomes a space, e.g. "C:\Mis%Datos" gives "C:\Mis
                        // Datos\". The trailing backslash is needed because file names are
                        // appended directly to FolderDroid.
                        convertFolderDroid = textcommand[2].Replace("%", " ");
                        FolderDroid = convertFolderDroid + "\\";
                        // Task.Run keeps the blocking FTP calls off the UI thread; the await
                        // resumes on the UI thread, so Close runs there.
                        await Task.Run(() => LeeListaFicherosFTP("Pedidos"));
                        this.Close();
                        break;

                    case "inventarios":
                        Desctipooperacion = "Almacén";
                        LbltipoProceso.Content = Desctipooperacion;
                        convertFolderDroid = textcommand[2].Replace("%", " ");
                        FolderDroid = convertFolderDroid + "\\";
                        // Inventory files are saved locally with the "INV_" prefix added in
                        // LeeListaFicherosFTP.
                        await Task.Run(() => LeeListaFicherosFTP("Inventarios"));
                        this.Close();
                        break;

                    case "visualizarfirma":
                        Desctipooperacion = "Firmas";
                        LbltipoProceso.Content = Desctipooperacion;

                        // The document type and number are stored in GBapp before the dialog
                        // opens; ShowDialog blocks, so the window closes only after the dialog
                        // does.
                        GBapp.TipoDoc = textcommand[2];
                        GBapp.NumeroDoc = textcommand[3];

                        VerFirma v = new VerFirma();
                        v.ShowDialog();

                        this.Close();
                        break;

                    case "cobrosventas":
                        Desctipooperacion = "Cobros";
                        LbltipoProceso.Content = Desctipooperacion;
                        // With arguments "X" and "Y" the file is "PAGOS_X_Y.xml". Here
                        // FolderDroid holds the full local file path, not a folder.
                        ficheroDown = "PAGOS_" + textcommand[2] + "_" + textcommand[3] + ".xml";
                        convertFolderDroid = textcommand[4].Replace("%", " ");
                        FolderDroid = convertFolderDroid + "\\" + ficheroDown;

                        // borrarfichero is left at false, so the remote payments file stays on the
                        // server; a failure only shows a message.
                        if (!await Task.Run(() => DescargaFicheroFTP(WebFtp + CarpetaWebFTP + numeroRegistro + "/Pagos/" + ficheroDown, FolderDroid)))
                        {
                            MessageBox.Show("Problema de sincronización con " + ficheroDown);
                        }
                        this.Close();
                        break;

                    case "savepdfwithsing":
                        Desctipooperacion = "Preparando PDF con Firma...";
                        LbltipoProceso.Content = Desctipooperacion;

                        GB.Comun = textcommand[2];
                        GBapp.RutaPDF = textcommand[3];
                        GBapp.NamePDF = textcommand[4];
                        // Argument 5 packs type and number together: "F1234" gives TipoDoc "F" and
                        // NumeroDoc "1234".
                        GBapp.TipoDoc = textcommand[5].Substring(0, 1);
                        GBapp.NumeroDoc = textcommand[5].Substring(1);

                        // Runs on a worker thread; only the bitmap step inside it is sent back to
                        // the UI thread through the Dispatcher.
                        await Task.Run(() => CrearPDFconFirma());

                        this.Close();
                        break;
                }
            }
            else
            {
                this.Close(); //No hay argumentos

            }
        }


        /// <summary>
        /// Leemos los ficheros a descargar
        /// </summary>
        /// <param name="folderFtp"></param>
        private void LeeListaFicherosFTP(string folderFtp)
        {
            string codFolder = "";
            // Only "Inventarios" gets a local prefix; "Pedidos" files keep their remote names.
            if (folderFtp.Equals("Inventarios"))
            {
                codFolder = "INV_";
            }


            string folderzalterio = WebFtp + CarpetaWebFTP + numeroRegistro + "/" + folderFtp + "/";
            try
            {
                FtpWebRequest WRFile = (FtpWebRequest)FtpWebRequest.Create(folderzalterio);
                // ListDirectory returns one file name per line, which the loop below reads in
                // order.
                WRFile.Method = System.Net.WebRequestMethods.Ftp.ListDirectory;
                WRFile.UsePassive = ftpPasiveMode;
                WRFile.Credentials = new NetworkCredential(nameUser, passUser);
                FtpWebResponse ResponseDescarga = (FtpWebResponse)WRFile.GetResponse();
                Stream responseStream = ResponseDescarga.GetResponseStream();
                StreamReader sr = new StreamReader(responseStream);
                List<string> ficherosFTP = new List<string>();

                string fichero = sr.ReadLine();
                // The loop stops at the first empty line or at the end of the stream; each name is
                // downloaded and deleted before the next is read.
                while (!string.IsNullOrEmpty(fichero))
                {
                    ficherosFTP.Add(fichero);
                    string ficheroLocal = FolderDroid + codFolder + fichero;
                    // A name that resolves outside FolderDroid, such as one containing "..\", is
                    // skipped without being downloaded.
                    if (!RutaDentroDeCarpeta(FolderDroid, ficheroLocal))
                    {
                        fichero = sr.ReadLine();
                        continue;
                    }
                    // Passing true makes DescargaFicheroFTP delete the remote file after writing
                    // it, so it no longer appears in later listings.
                    bool resultado = DescargaFicheroFTP(folderzalterio + fichero, ficheroLocal, true);
                    // The first failure ends the whole run: files already handled stay local and
                    // deleted remotely, and the rest stay on the server.
                    if (!resultado)
                    {
                        sr.Close();
                        ResponseDescarga.Close();
                        MessageBox.Show("Problema de sincronización con " + fichero);
                        return;
                    }
                    fichero = sr.ReadLine();
                }
                sr.Close();
                ResponseDescarga.Close();
            }
            catch (Exception ex)
            {
                // Exceptions from the listing request, such as a failed connection, login or a
                // missing folder, end up here.
                MessageBox.Show("Problema de conexión: " + ex.Message);
            }
        }


        /// <summary>
        /// Descargamos el fichero
        /// </summary>
        /// <param name="ficheroftp"></param>
        /// <param name="foldertodown"></param>
        /// <param name="borrarfichero"></param>
        private bool DescargaFicheroFTP(string ficheroftp, string foldertodown, bool borrarfichero = false)
        {
            try
            {
                // Returns true only if the download, the local write and, when requested, the
                // remote delete all succeed; any exception gives false.
                FtpWebRequest WRFile = (FtpWebRequest)FtpWebRequest.Create(ficheroftp);
                WRFile.Credentials = new NetworkCredential(nameUser, passUser);
                WRFile.Method = System.Net.WebRequestMethods.Ftp.DownloadFile;
                WRFile.UsePassive = ftpPasiveMode;
                FtpWebResponse ResponseDescarga = (FtpWebResponse)WRFile.GetResponse();
                Stream responseStream = ResponseDescarga.GetResponseStream();
                StreamReader sr = new StreamReader(responseStream);
                // Creates or overwrites the local file at this exact path.
                StreamWriter sw = new StreamWriter(foldertodown);

                // The whole file is read into memory as text and written with WriteLine, so the
                // local copy ends with an extra line break.
                sw.WriteLine(sr.ReadToEnd());

                sw.Close();
                sr.Close();
                ResponseDescarga.Close();

                if (borrarfichero)
                {
                    // The delete result becomes the result, so a failed delete counts as a failed
                    // download even though the local file was written.
                    return BorrarFicheroFTP(ficheroftp);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }


        /// <summary>
        /// Comprueba que la ruta queda dentro de la carpeta indicada
        /// </summary>
        private static bool RutaDentroDeCarpeta(string carpeta, string ruta)
        {
            try
            {
                // An empty folder is treated as the current directory.
                string baseCompleta = Path.GetFullPath(string.IsNullOrEmpty(carpeta) ? "." : carpeta);
                if (!baseCompleta.EndsWith(Path.DirectorySeparatorChar.ToString()))
                {
                    // The trailing separator keeps "C:\Datos" from matching "C:\DatosOtros\x",
                    // which shares the same leading characters.
                    baseCompleta += Path.DirectorySeparatorChar;
                }
                string rutaCompleta = Path.GetFullPath(ruta);
                // The comparison ignores case, matching Windows paths, so "c:\datos\A.xml" counts
                // as inside "C:\Datos\".
                return rutaCompleta.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                // A path that GetFullPath rejects, for example one with invalid characters, counts
                // as outside the folder.
                return false;
            }
        }


        /// <summary>
        /// Sends an FTP delete; any exception, including an error status from the server, returns
        /// false.
        /// </summary>
        private bool BorrarFicheroFTP(string ficheroftp)
        {
            try
            {
                FtpWebRequest WRFile = (FtpWebRequest)FtpWebRequest.Create(ficheroftp);
                WRFile.Credentials = new NetworkCredential(nameUser, passUser);
                WRFile.Method = System.Net.WebRequestMethods.Ftp.DeleteFile;
                WRFile.UsePassive = ftpPasiveMode;
                FtpWebResponse ResponseBorrar = (FtpWebResponse)WRFile.GetResponse();
                ResponseBorrar.Close();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Looks for the signature in repa2 first and then repaf, saves it as a PNG beside the PDF,
        /// writes "&lt;name&gt;_FR.pdf" with the original pages plus a signature page, and deletes
        /// the PNG. It returns without output when no signature exists or the image cannot be
        /// decoded.
        /// </summary>
        private void CrearPDFconFirma()
        {
            //algunos caracteres se convierten "%" con espacio
            GBapp.RutaPDF = GBapp.RutaPDF.Replace("%", " ");
            GBapp.NamePDF = GBapp.NamePDF.Replace("%", " ");
            // With RutaPDF "C:\Docs" and NamePDF "Albaran 7", this gives "C:\Docs\Albaran 7.png";
            // the PDF paths below follow the same pattern.
            string nameIMGFirma = GBapp.RutaPDF + "\\" + GBapp.NamePDF + ".png";

            //leo los datos necesarios para el proceso
            NSGUTIL.Util CtlUti = new Util();
            string Direc = "";
            string Comun = "";
            string Sucursal = "";
            string Login = "";
            short error = 0;

            CtlUti.LocalizaEMpresa(ref error, ref Direc, ref Sucursal, ref Comun, ref Login);
            JalviRen.GB.Direc = Direc;
            NetFile.NSFile RxI = new NetFile.NSFile();
            NetFile.NSFile RxF = new NetFile.NSFile();

            // With Direc "C:\Emp" and a Comun of "01", the files opened are "C:\Emp\repa201.nsd"
            // and "C:\Emp\repaf01.nsd".
            RxI.OpenFile(JalviRen.GB.Direc + @"\repa2" + JalviRen.GB.Comun + ".nsd", JalviRen.GB.Direc);

            RxF.OpenFile(JalviRen.GB.Direc + @"\repaf" + JalviRen.GB.Comun + ".nsd", JalviRen.GB.Direc);


            //leemos la firma del documento/cliente
            string RecNom = "";
            string RecDni = "";
            string RecFecha = "";
            string RecHora = "";
            string RecObs = "";
            string RecFirma = "";

            // A match in repa2 wins; repaf is filtered only when repa2 has no matching record, and
            // the fields come from the current record of the matching file.
            RxI.Filter("tipo = " + GBapp.TipoDoc + " and documento = " + GBapp.NumeroDoc);
            if (RxI.RecordCount > 0)
            {
                RecNom = RxI.get_Fields("nombre recibi");
                RecDni = RxI.get_Fields("dni recibi");
                RecFecha = RxI.get_Fields("fecha recibi");
                RecHora = RxI.get_Fields("hora recibi");
                RecObs = RxI.get_Fields("obs recibi");
                RecFirma = RxI.get_Fields("firma");

            }
            else
            {
                RxF.Filter("tipo = " + GBapp.TipoDoc + " and documento = " + GBapp.NumeroDoc);
                if (RxF.RecordCount > 0)
                {
                    RecNom = RxF.get_Fields("nombre recibi");
                    RecDni = RxF.get_Fields("dni recibi");
                    RecFecha = RxF.get_Fields("fecha recibi");
                    RecHora = RxF.get_Fields("hora recibi");
                    RecObs = RxF.get_Fields("obs recibi");
                    RecFirma = RxF.get_Fields("firma");

                }


            }
            RxI.CloseDB();
            RxF.CloseDB();

            // RecFirma is not trimmed here; the check inside the try trims it, so a signature made
            // only of spaces creates no image.
            RecNom = RecNom.Trim();
            RecDni = RecDni.Trim();
            RecFecha = RecFecha.Trim();
            RecHora = RecHora.Trim();
            RecObs = RecObs.Trim();

            //cuando no hay firma no sigo el proceso
            if (string.IsNullOrEmpty(RecFirma))
            {
                return;
            }


            //creamos la IMG con la información en base64 de la firma
            //pasamos la información al dispatcher para mayor fluidez en esta función
            try
            {
                if (RecFirma.Trim().Length > 0)
                {
                    // Invoke blocks this worker until the UI thread finishes, because the WPF
                    // bitmap objects are created there. A return inside the lambda leaves only the
                    // lambda, so failure is passed back through tengoError.
                    this.Dispatcher.Invoke(() =>
                    {

                        // Invalid base64 throws here; Invoke rethrows it on the worker thread, and
                        // the outer catch shows its message.
                        byte[] bytes = Convert.FromBase64String(RecFirma);
                        BitmapImage image = new BitmapImage();
                        image.BeginInit();
                        image.StreamSource = new MemoryStream(bytes);
                        try
                        {
                            // EndInit decodes the bytes; undecodable image data sets tengoError
                            // instead of throwing.
                            image.EndInit();
                        }
                        catch
                        {
                            tengoError = true;
                            return;
                        }

                        System.Windows.Controls.Image NewImage = new System.Windows.Controls.Image();
                        // These sizes apply only to the control; the encoder below reads the
                        // BitmapImage through Source, so the PNG keeps the decoded pixel size.
                        NewImage.Width = 250;
                        NewImage.Height = 250;
                        NewImage.Stretch = System.Windows.Media.Stretch.Uniform;

                        NewImage.Source = image;

                        PngBitmapEncoder encoder = new PngBitmapEncoder();

                        encoder.Frames.Add(BitmapFrame.Create((BitmapSource)NewImage.Source));

                        // FileMode.Create overwrites a PNG of the same name left from an earlier
                        // run.
                        using (FileStream stream = new FileStream(nameIMGFirma, FileMode.Create))
                        {
                            encoder.Save(stream);
                        }
                    });
                }
            }
            catch (Exception errorcatch)
            {
                MessageBox.Show(errorcatch.Message);
                return;
            }

            // Stops before the PDF is opened when the bitmap step failed.
            if (tengoError)
            {
                return;
            }
            //cargamos el fichero PDF sin firma
            PdfDocument inputDocument;
            try
            {
                // Import mode is needed because the pages are added to a different document below.
                inputDocument = PdfReader.Open(GBapp.RutaPDF + "\\" + GBapp.NamePDF + ".pdf", PdfDocumentOpenMode.Import);
            }
            catch (Exception errorcatch)
            {
                MessageBox.Show(errorcatch.Message);
                return;
            }

            //nuevo PDF
            PdfDocument outputDocument = new PdfDocument();
            outputDocument.Info.Title = "Creado por App Zalterio";

            //copiamos el contenido del PDF original
            for (int idx = 0; idx < inputDocument.Pages.Count; idx++)
            {
                outputDocument.AddPage(inputDocument.Pages[idx]);
            }

            //añadimos una página con la firma y la firma

            // Crea una página en blanco en este documento
            PdfPage page = outputDocument.AddPage();

            //cargamos la firma de la IMG creada
            XImage firmaImg = XImage.FromFile(nameIMGFirma);

            // Obtén un objeto XGraphics para dibujar en la página
            XGraphics gfx = XGraphics.FromPdfPage(page);

            // Una fuente real que debes crear, para pintar con ellas
            XFont font = new XFont("Verdana", 12, XFontStyle.Bold);

            // Dibuja el texto
            gfx.DrawString("Entregado y autorizado por:" + RecNom, font, XBrushes.Black,
                new XRect(40, 20, page.Width, page.Height), XStringFormats.TopLeft);

            gfx.DrawString("DNI:" + RecDni, font, XBrushes.Black,
                new XRect(40, 40, page.Width, page.Height), XStringFormats.TopLeft);

            gfx.DrawString("Fecha:" + RecFecha + "   " + RecHora, font, XBrushes.Black,
                new XRect(40, 60, page.Width, page.Height), XStringFormats.TopLeft);

            gfx.DrawString("Obs:" + RecObs, font, XBrushes.Black,
                new XRect(40, 80, page.Width, page.Height), XStringFormats.TopLeft);

            // Dibuja la firma
            gfx.DrawImage(firmaImg, 40, 100, 250, 250);

            // Guardamos el nuevo documento
            string filename = GBapp.RutaPDF + "\\" + GBapp.NamePDF + "_FR.pdf";
            // The original PDF is left unchanged; the signed copy gets the "_FR" suffix and
            // replaces any earlier copy.
            outputDocument.Save(filename);

            //lo borramos
            try
            {
                // The temporary PNG is no longer needed; failure to delete it is ignored and the
                // PDF is kept.
                File.Delete(nameIMGFirma);
            }
            catch
            {

            }
        }

        /// <summary>
        /// Llamamos a UTIL para acceso a Registry
        /// </summary>
        private string LeerNumeroRegistro()
        {
            RegEdit regedit = new RegEdit();

            // The value read becomes numeroRegistro, the folder of the FTP server that holds this
            // installation's files.
            return regedit.Read_Registry("Register", null, null, null);
        }

        #endregion


        #region Eventos
        /// <summary>
        /// Cerramos la ventana
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Also the only way to close the window after an unrecognized command-line operation.
            this.Close();

        }

        /// <summary>
        /// Leemos datos iniciales
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Initialized(object sender, EventArgs e)
        {

            //Definimos información global para la aplicación
            numeroRegistro = LeerNumeroRegistro();
            // Must follow LeerNumeroRegistro because the FTP URLs include numeroRegistro;
            // LeerCommand is async void, so this handler returns at its first await.
            LeerCommand();
        }
        #endregion


    }
}
