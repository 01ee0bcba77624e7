/*
 * Shows the signature record of the current document. When the window is initialized, it finds the
 * company's data path and searches the repa2 file for a record matching GBapp.TipoDoc followed by
 * GBapp.NumeroDoc. If none is found there, it searches the repaf file instead, then fills the
 * labels and decodes the stored base64 signature into ImgFirma. Escape or the cancel button closes
 * the window.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Imaging;

using NSGUTIL;
using NetFile;

using ActualizarZalterioLite.Globales;

namespace ActualizarZalterioLite
{
    /// <summary>
    /// Lógica de interacción para w_firma.xaml
    /// </summary>
    public partial class VerFirma : System.Windows.Window
    {
        public VerFirma()
        {
            InitializeComponent();
        }
        /// <summary>
        /// The repaf file is opened only when repa2 has no matching record, so repa2 takes
        /// precedence; each opened file is closed after reading.
        /// </summary>
        private void BuscarFirma()
        {
            var util = new NSGUTIL.Util();
            string path = "";
            string comun = "";
            string login = "";
            string sucursal = "";
            string bitmapdata = "";
            // LocalizaEMpresa fills these by reference, and only path and comun are used
            // afterwards to build file names.
            short empresa = 0;
            // Obtener path de la empresa actual
            util.LocalizaEMpresa(ref empresa, ref path, ref sucursal, ref comun, ref login);
            var objdoc = new NetFile.NSFile();
            var objdocD = new NetFile.NSFile();
            objdocD.OpenFile(path + "\\repa2" + comun + ".nsd", path);
            // The same filter expression is used on both files, so a record is matched the same
            // way in either.
            objdocD.Filter("\\2\\" + GBapp.TipoDoc + GBapp.NumeroDoc);
            if (objdocD.RecordCount > 0)
            {
                LblName.Content = objdocD.get_Fields("nombre recibi");
                LblDni.Content = "DNI: " + objdocD.get_Fields("dni recibi");
                LblFecha.Content ="Fecha y Hora: " + objdocD.get_Fields("fecha recibi") +"  "+ objdocD.get_Fields("hora recibi");
                Lblobs.Content = objdocD.get_Fields("obs recibi");
                // The signature is stored as base64 text in the "firma" field.
                bitmapdata = objdocD.get_Fields("firma");
            }
            else
            {
                objdoc.OpenFile(path + "\\repaf" + comun + ".nsd", path);
                objdoc.Filter("\\2\\" + GBapp.TipoDoc + GBapp.NumeroDoc);
                objdoc.MoveFirst();
                if (objdoc.RecordCount > 0)
                {
                    LblName.Content = objdoc.get_Fields("nombre recibi");
                    LblDni.Content = "DNI: " + objdoc.get_Fields("dni recibi");
                    LblFecha.Content = "Fecha y Hora: " + objdoc.get_Fields("fecha recibi") + "  " + objdoc.get_Fields("hora recibi");
                    Lblobs.Content = objdoc.get_Fields("obs recibi");
                    bitmapdata = objdoc.get_Fields("firma");
                }
                objdoc.CloseDB();
            }
            objdocD.CloseDB();
            // bitmapdata stays empty when neither file matches. The null check guards the Trim
            // call below in case the field returns null.
            if (bitmapdata == null)
                return;
            // Any failure while decoding or building the image is ignored, leaving the labels
            // filled and no picture shown.
            try
            {
                if (bitmapdata.Trim().Length > 0)
                {
                    byte[] bytes = Convert.FromBase64String(bitmapdata);
                    System.Windows.Media.Imaging.BitmapImage image = new System.Windows.Media.Imaging.BitmapImage();
                    image.BeginInit();
                    image.StreamSource = new System.IO.MemoryStream(bytes);
                    image.EndInit();
                    ImgFirma.Source = image;
                }
            }            
            catch
            {
            }
        }
        /// <summary>
        /// PreviewKeyDown receives Escape before focused child controls can handle it.
        /// </summary>
        private void Window_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                this.Close();
            }
        }

        /// <summary>
        /// Loads the data once, when the window is initialized.
        /// </summary>
        private void Window_Initialized(object sender, EventArgs e)
        {
            BuscarFirma();
        }

        private void Botcancelar_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
}
