namespace JalviRen
{
	/// <summary>
	/// The assistance request that MainWindow posts as JSON.
	/// </summary>
	class DatosAsistenciaERP
	{
		public string AtenderMediante { get; set; }
		public string GrupoAsistencia { get; set; }
		public string TipoAsistencia { get; set; }
		public string Company { get; set; }
		public string Contacto { get; set; }
		public string Email { get; set; }
		public string Motivo { get; set; }
		public string NumeroSerie { get; set; }
		public string Telefono { get; set; }
	}
}
