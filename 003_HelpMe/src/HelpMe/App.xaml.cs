using System.Windows;
namespace HelpMe
{
    /// <summary>
    /// Lógica de interacción para App
    /// </summary>
    public partial class App : Application
    {
    }
}
