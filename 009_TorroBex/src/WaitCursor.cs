using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace TorroBex
{
	/// <summary>
	/// Befüllt sich mit den dll-Schnittstellen um Cursorbilder direkt im System auszutauschen.
	/// (Z.B. Animierte Cursor aus ICO-Dateien).
	/// </summary>
	public class WaitCursor
	{
		/// <summary>
		/// The A entry point matches the default ANSI string marshalling. It returns zero if the
		/// file cannot be loaded.
		/// </summary>
		[DllImport("user32", EntryPoint="LoadCursorFromFileA")]  
		private static extern IntPtr LoadCursorFromFile(string lpFileName);  

		[DllImport("user32", EntryPoint="SetSystemCursor")]  
		private static extern bool SetSystemCursor(IntPtr hcur,int id);  

		[DllImport("user32", EntryPoint="SetCursor")]  
		private static extern long SetCursor(IntPtr hCursor);  

		[DllImport("user32", EntryPoint="GetCursor")]  
		private static extern long GetCursor();  

		[DllImport("user32", EntryPoint="CopyIcon")]  
		private static extern IntPtr CopyIcon(IntPtr hcur);  

		private IntPtr WaitCursorHandle;
		/// <summary>
		/// StartAnimatedCursor stores the current thread cursor here.
		/// </summary>
		public IntPtr OldCursorHandle;

		#region standard cursors  
		private const int OCR_APPSTARTING = 32650;  
		private const int OCR_CROSS = 32515;   
		private const int OCR_HAND = 32649;   
		private const int OCR_IBEAM = 32513;   
		private const int OCR_ICON = 32641;   
		private const int OCR_NO = 32648;   
		private const int OCR_NORMAL = 32512;   
		private const int OCR_SIZE = 32640;   
		private const int OCR_SIZEALL = 32646;   
		private const int OCR_SIZENESW = 32643;   
		private const int OCR_SIZENS = 32645;   
		private const int OCR_SIZENWSE = 32642;   
		private const int OCR_SIZEWE = 32644;   
		private const int OCR_UP = 32516;   
		private const int OCR_WAIT = 32514;   
		#endregion
  
		public WaitCursor(string psFilename)
		{
			// Without user32 (Mono on Linux) there is no cursor to load, as for an unreadable file.
			try { WaitCursorHandle = LoadCursorFromFile(psFilename); } catch (DllNotFoundException) { } catch (EntryPointNotFoundException) { }
		}
  
		public void StartAnimatedCursor()
		{    
			// This changes only the calling thread's current cursor, and the next WM_SETCURSOR
			// handling may replace it. The system cursors stay untouched.
			OldCursorHandle = new IntPtr(GetCursor());
			SetCursor(WaitCursorHandle);
		}
  
		public void RestoreLastCursor()
		{
			// This restores the calling thread's cursor; the system cursors stay untouched.
			SetCursor(OldCursorHandle); 
		}
	}
}
