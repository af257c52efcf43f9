using System;
using System.Drawing;
using System.Windows.Forms;

#if TORROBEX
namespace TorroBex
#else
namespace PritaNex
#endif
{
    /// <summary>
    /// The start picture shown while InitFramework loads: the branding image "splash" with the
    /// version and the licence holder written on it. Position, font and colour of both texts come
    /// from the branding settings; a negative X or Y counts from the right or bottom edge.
    /// </summary>
    public class frmSplashScreen : Form
    {
        internal Label lblVersion;
        internal Label lblLicense;

        public frmSplashScreen(BrandingSettings poBrandingSettings, string psVersion, string psLicenseInfo)
        {
#if TORROBEX
            Image oSplash = poBrandingSettings.get_Image(BrandingSettings.GraphicKeys.splash);
#else
            Image oSplash = poBrandingSettings.GetImage(BrandingSettings.GraphicKeys.splash);
#endif

            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.CenterScreen;
            ShowInTaskbar = false;
            ControlBox = false;
            Text = poBrandingSettings.ApplicationName;
            BackgroundImage = oSplash;
            BackgroundImageLayout = ImageLayout.None;
            ClientSize = oSplash.Size;

            lblVersion = NewLabel(psVersion, poBrandingSettings.SplashVersionLabelFontName, poBrandingSettings.SplashVersionLabelFontSize,
                    poBrandingSettings.SplashVersionLabelFontStyle, poBrandingSettings.SplashLabelColor);
            lblVersion.Location = LabelLocation(lblVersion, poBrandingSettings.SplashVersionLabelX, poBrandingSettings.SplashVersionLabelY);
            lblVersion.Visible = poBrandingSettings.ShowSplashVersionLabel;

            lblLicense = NewLabel(psLicenseInfo, poBrandingSettings.SplashLicenseLabelFontName, poBrandingSettings.SplashLicenseLabelFontSize,
                    poBrandingSettings.SplashLicenseLabelFontStyle, poBrandingSettings.SplashLabelColor);
            lblLicense.Location = LabelLocation(lblLicense, poBrandingSettings.SplashLicenseLabelX, poBrandingSettings.SplashLicenseLabelY);

            Controls.Add(lblVersion);
            Controls.Add(lblLicense);
        }

        private static Label NewLabel(string psText, string psFontName, int piFontSize, int piFontStyle, Color poColor)
        {
            Label oLabel = new Label();
            oLabel.AutoSize = true;
            oLabel.BackColor = Color.Transparent;
            oLabel.ForeColor = poColor;
            oLabel.Font = new Font(psFontName, piFontSize, (FontStyle)piFontStyle);
            oLabel.Text = psText;
            return oLabel;
        }

        private Point LabelLocation(Label poLabel, int piX, int piY)
        {
            Size oSize = poLabel.PreferredSize;
            return new Point(piX < 0 ? ClientSize.Width + piX - oSize.Width : piX,
                             piY < 0 ? ClientSize.Height + piY - oSize.Height : piY);
        }
    }
}
