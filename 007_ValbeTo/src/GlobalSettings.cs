using System;
using System.Drawing;

namespace ValbeTo
{
    /// <summary>
    /// Beschreibt unterschiedliche Einstellungen, die die Darstellung von Informationen oder das Verhalten von Controls beim verwenden betrifft
    /// </summary>
    public class GlobalSettings
    {
        /// <summary>
        /// Definiert die grundlegende Farbe der AE, die in allen Apps als Hintergrundfarben für Wizardseiten, ButtonBars u.v.m. gewüscht ist.
        /// </summary>
        public static Color ApplicationColor;

        /// <summary>
        /// These four and ApplicationColor have no initializer and are Color.Empty (alpha 0) until
        /// assigned. Color is a struct, so a reader that stored a value keeps its own copy when the
        /// field is reassigned later.
        /// </summary>
        public static Color ApplicationColorLighter1;

        public static Color ApplicationColorLighter2;

        /// <summary>
        /// The Darker variants are not derived from ApplicationColor here. Each one must be set on
        /// its own.
        /// </summary>
        public static Color ApplicationColorDarker1;

        public static Color ApplicationColorDarker2;

        #region Internal settings

        /// <summary>
        /// Einstellungen für Wizards
        /// </summary>
        public class Wizard
        {

            /// <summary>
            /// Einzeiliges Eingabefeld für den Input-String
            /// </summary>
            public static System.Drawing.Font TextInputField_Font = new System.Drawing.Font("Arial", 12, FontStyle.Regular);

            /// <summary>
            /// Einstellung: Checkbox für Wiederholung
            /// </summary>
            public static System.Drawing.Font RepetitionCheckbox_Font = new System.Drawing.Font("Arial", 10, FontStyle.Regular);

            /// <summary>
            /// Einstellung: Checkbox für Wiederholung
            /// </summary>
            public static string Repetition_TextSuffix = "✔";

        }

        /// <summary>
        /// Eintellungen für die FunctionEditor Controls.
        /// </summary>
        public class FunctionEditor
        {
            /// <summary>
            /// Schrift: Parameterliste.
            /// </summary>
            public static System.Drawing.Font Font_ParameterList = new System.Drawing.Font("Arial", 9);

            /// <summary>
            /// Schrift: Editor-Feld.
            /// </summary>
            public static System.Drawing.Font Font_FunctionEditor = new System.Drawing.Font("Arial", 11);

            #region Colors ("AE"-Script-Editor)

            /// <summary>
            /// Farbe: Hintergrund für das Berechungsfenster
            /// </summary>
            public static System.Drawing.Color Color_EditorReadOnlyBackround = System.Drawing.Color.FromArgb(235, 235, 235);

            /// <summary>
            /// Farbe: Kommentare
            /// </summary>
            public static System.Drawing.Color Color_CodeComment = System.Drawing.Color.Green;

            /// <summary>
            /// Farbe: Parameter-Hintergründe
            /// </summary>
            public static System.Drawing.Color Color_CodeParamBackground = System.Drawing.Color.FromArgb(0xFF, 0xE6, 0xFF, 0xE6);

            /// <summary>
            /// Farbe: Strings im Code
            /// </summary>
            public static System.Drawing.Color Color_CodeStringConstant = System.Drawing.Color.DarkRed;

            /// <summary>
            /// Farbe: Sprachkonstrukte, z.B. Functions, Boolsche Operatoren etc.
            /// </summary>
            public static System.Drawing.Color Color_CodeLanguageKeywords = System.Drawing.Color.Navy;

            /// <summary>
            /// Farbe: Funtionen, die als Parameter-Platzhalter dienen
            /// </summary>
            public static System.Drawing.Color Color_CodeLanguageOperators = System.Drawing.Color.Blue;
            #endregion


        }

        /// <summary>
        /// Einstellungen für das GridInput-Control
        /// </summary>
        public class GridInput
        {

            /// <summary>
            /// Farbe: Graues Input-Feld eines zur Zeit nicht verfügbaren (ausgegrauten) Gridfelds
            /// </summary>
            public static System.Drawing.Color Color_CellDisabled = System.Drawing.Color.FromArgb(0xFF, 249, 249, 249);

            /// <summary>
            /// Farbe: Nicht aktiviertes Element
            /// </summary>
            public static System.Drawing.Color Color_ElementNotActivated = System.Drawing.Color.FromArgb(0xFF, 210, 210, 210);

            /// <summary>
            /// Farbe: Gruppentitel im Grid (und Feldumrandung etwa in der derzeit verwendeten Farbe)
            /// </summary>
            public static System.Drawing.Color Color_CellGroup = System.Drawing.Color.FromArgb(0xFF, 230, 230, 230);

            /// <summary>
            /// Farbe: Gruppentitel im Grid
            /// </summary>
            public static System.Drawing.Color Color_CellGroupText = System.Drawing.Color.FromArgb(0xFF, 80, 80, 80);

            /// <summary>
            /// Farbe: Inputfeld für Zugriffsrecht eingeschränkt
            /// </summary>
            public static System.Drawing.Color Color_CellNoPermission = System.Drawing.Color.FromArgb(255, 230, 230);

            /// <summary>
            /// Farbe: Inputfeld für optionale Auswahl
            /// </summary>
            public static System.Drawing.Color Color_CellOptional = System.Drawing.Color.LightYellow;

            /// <summary>
            /// Farbe: Hintergrund für Inputfelder mit Funktionsinput.
            /// </summary>
            public static System.Drawing.Color Color_CellFunctionBackground = System.Drawing.Color.FromArgb(0xFF, 242, 201, 170);

            /// <summary>
            /// Farbe: Funktionstext
            /// </summary>
            public static System.Drawing.Color Color_CellFunctionText = System.Drawing.Color.FromArgb(0xFF, 50, 50, 50);

            /// <summary>
            /// Schriftart: Standard
            /// </summary>
            public static System.Drawing.Font Font_CellText = new System.Drawing.Font("Arial", 9);

            /// <summary>
            /// Schriftart: Fett
            /// </summary>
            public static System.Drawing.Font Font_CellTextBold = new System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Bold);

            /// <summary>
            /// Schriftart: Einblenden-Container
            /// </summary>
            public static System.Drawing.Font Font_CellTextItalic = new System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Italic);

            /// <summary>
            /// Schriftart: Unterstrichen
            /// </summary>
            public static System.Drawing.Font Font_CellTextUnderline = new System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Underline);

            /// <summary>
            /// Schriftart: Untertitel
            /// </summary>
            public static System.Drawing.Font Font_SubGroup = new System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Bold);

            /// <summary>
            /// Schriftart: Kursiv
            /// </summary>
            public static System.Drawing.Font Font_CellFunctionText = new System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Italic);

        }


        /// <summary>
        /// Einstellungen für alles, was mit dem Zusammenbauen der Dokumente zu tun hat
        /// </summary>
        public class DocumentBuilder
        {
            /// <summary>
            /// Farbe: Variablen im Dokument
            /// </summary>
            public static Color ColorVariables = Color.FromArgb(0xFF, 21, 83, 44);

            /// <summary>
            /// Farbe: Matrix-Variablen im Dokument
            /// </summary>
            public static Color ColorMatrixVariables = Color.FromArgb(0xFF, 21, 83, 44);


            /// <summary>
            /// Farbe: AE-Funktionen im Dokument
            /// </summary>
            public static Color ColorFunctions = Color.FromArgb(0xFF, 210, 113, 56);

            /// <summary>
            /// Farbe: Invalide Verweise (z.B. RFT im DEU)
            /// </summary>
            public static Color ColorInvalidReference = Color.FromArgb(0xFF, 180, 50, 50);

            /// <summary>
            /// Farbe: Verweis-Link
            /// </summary>
            public static Color ColorDocumentLink = Color.FromArgb(0xFF, 180, 180, 180);

            /// <summary>
            /// Farbe: Kapitel und Abschnittstitel
            /// </summary>
            public static Color ColorDocumentChapterSections = Color.FromArgb(0xFF, 160, 160, 250);

            /// <summary>
            /// Farbe: Idente Switches im Dokument -> Eindeutigkeit der Darstellung 
            /// </summary>
            public static Color ColorTrueSwitches = Color.DarkGreen;

            /// <summary>
            /// Farbe: Nicht idente Switches im Dokument
            /// </summary>
            public static Color ColorFalseSwitches = Color.DarkRed;

            /// <summary>
            /// Farbe: Auszeichnung, z.B. für Variablen
            /// </summary>
            public static Color ColorMarkup = Color.Blue;

            /// <summary>
            /// Farbe: Textindividualisierung
            /// </summary>
            public static Color ColorTextIndividualization = Color.FromArgb(0xFF, 130, 102, 84);


            /// <summary>
            /// String: als Platzhalter für Verweise (Hyperlinks)
            /// </summary>
            public static string HyperlinkStringRepresentation = "[...]";

            /// <summary>
            /// Platzhalter: Bei ausgelassenen Hyperlinks
            /// </summary>
            public static string HyperlinkHiddenRepresentationT1 = "[{0} ausgeblendet]";

            /// <summary>
            /// Platzhalter: Positionsmarke
            /// </summary>
            public static string PositonMarkerRepresentationT1 = "[Positionsmarke: {0}]";

        }

        /// <summary>
        /// Einstellungen für den Dialogbaum
        /// </summary>
        public class DialogTree
        {

            /// <summary>
            /// Farben wechselnde Zeilen
            /// </summary>
            public static System.Drawing.Color Color_AlternateRow = System.Drawing.Color.FromArgb(0xFF, 238, 245, 238);

        }

        #endregion

    }
}
