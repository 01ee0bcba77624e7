// Stand-in for FontAwesome.WPF's ImageAwesome control (the package is not served here).
// Only what 001 Actualizar uses: fa:ImageAwesome (xmlns http://schemas.fontawesome.io/icons/)
// with Icon="Cog" and Spin. It shows a cog sign (U+2699) that turns while Spin is true.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Animation;

[assembly: XmlnsDefinition("http://schemas.fontawesome.io/icons/", "FontAwesome.WPF")]

namespace FontAwesome.WPF
{
    public enum FontAwesomeIcon
    {
        Cog
    }

    public class ImageAwesome : Viewbox
    {
        readonly RotateTransform giro = new RotateTransform();
        bool spin;

        public ImageAwesome()
        {
            Child = new TextBlock
            {
                Text = "\u2699",
                RenderTransformOrigin = new Point(0.5, 0.5),
                RenderTransform = giro
            };
        }

        public FontAwesomeIcon Icon { get; set; }

        public bool Spin
        {
            get { return spin; }
            set
            {
                spin = value;
                if (spin)
                {
                    giro.BeginAnimation(RotateTransform.AngleProperty,
                        new DoubleAnimation(0, 360, TimeSpan.FromSeconds(1)) { RepeatBehavior = RepeatBehavior.Forever });
                }
                else
                {
                    giro.BeginAnimation(RotateTransform.AngleProperty, null);
                }
            }
        }
    }
}
