using System;
using System.Runtime.InteropServices;

namespace PritaNex
{
    public class WaitCursor
    {

        /// <summary>
        /// OldCursorHandle is captured by StartAnimatedCursor; RestoreLastCursor sets it back as the current cursor.
        /// </summary>
        public nint OldCursorHandle = 0;
        readonly nint WaitCursorHandle;

        [DllImport("user32")]
        static extern nint LoadCursorFromFile(string lpFileName);

        [DllImport("user32")]
        static extern bool SetSystemCursor(nint hcur, int id);

        [DllImport("user32")]
        static extern long SetCursor(nint hCursor);

        [DllImport("user32")]
        static extern long GetCursor();

        [DllImport("user32")]
        static extern nint CopyIcon(nint hcur);



        const int OCR_APPSTARTING = 32650;
        const int OCR_CROSS = 32515;
        const int OCR_HAND = 32649;
        const int OCR_IBEAM = 32513;
        const int OCR_ICON = 32641;
        const int OCR_NO = 32648;
        const int OCR_NORMAL = 32512;
        const int OCR_SIZE = 32640;
        const int OCR_SIZEALL = 32646;
        const int OCR_SIZENESW = 32643;
        const int OCR_SIZENS = 32645;
        const int OCR_SIZENWSE = 32642;
        const int OCR_SIZEWE = 32644;
        const int OCR_UP = 32516;
        const int OCR_WAIT = 32514;

        public WaitCursor(String psFilename)
        {
            // Loads a cursor file, such as an animated one; a missing or unreadable file gives a
            // zero handle.
            // Without user32 (Mono on Linux) there is no cursor to load, as for an unreadable file.
            try { WaitCursorHandle = LoadCursorFromFile(psFilename); } catch (DllNotFoundException) { } catch (EntryPointNotFoundException) { }
        }

        public void StartAnimatedCursor()
        {
            // SetCursor changes only the current thread's cursor, and Windows Forms may reset it
            // on the next mouse move.
            OldCursorHandle = (nint)GetCursor();
            SetCursor(WaitCursorHandle);
        }

        public void RestoreLastCursor()
        {
            // SetCursor puts back the cursor that was current before StartAnimatedCursor.
            SetCursor(OldCursorHandle);
        }

    }

   
}
