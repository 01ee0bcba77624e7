namespace ActualizarZalterioLite.Globales
{
    /// <summary>
    /// The document and PDF that the command line names, shared by MainWindow and VerFirma.
    /// </summary>
    public static class GBapp
    {
        public static string TipoDoc { get; set; } = "";
        public static string NumeroDoc { get; set; } = "";
        public static string RutaPDF { get; set; } = "";
        public static string NamePDF { get; set; } = "";
    }
}
