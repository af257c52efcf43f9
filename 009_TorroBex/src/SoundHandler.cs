using System;
using System.Collections;
using System.IO;
using System.Runtime.InteropServices;

namespace TorroBex
{
    /// <summary>
    /// Keeps up to 100 .wav files from the sound folder in memory, keyed by file name without
    /// extension. Only one sound plays at a time.
    /// </summary>
    public class SoundHandler
    {
        //Es kann nur eine sound einzeln im hintergrund laufen d.h. wenn ein sound abgespielt wird, so wird
        //der alte gestoppt

        //play memWav
        [DllImport("winmm.dll", EntryPoint = "PlaySound", CharSet = CharSet.Auto)]
        static extern int PlaySound(byte[] data, int hmod, int flags);

        // See documention for the PlaySound API for more details
        const uint SND_SYNC = 0x0000; //synchrone Wiedergabe
        const uint SND_ASYNC = 0x0001; //asynchrone Wiedergabe, Funktion kehrt sofort zurück
        const uint SND_MEMORY = 0x0004; //Sound liegt im Speicher
        const uint SND_LOOP = 0x0008; //Endlos-Modus
        const uint SND_NOSTOP = 0x0010; //falls aktuell ein Sound läuft, kehrt die Funktion sofort zurück, SND_ASYNC muss gesetzt sein

        String _SoundPath;
        bool _Sound;


        SortedList _Waves = new SortedList(); //Liste mit allen memWaves

        public SoundHandler(string psSoundPath, bool pbEnableSound)
        {
            // Any error ends loading silently and keeps the files read so far. This includes a
            // missing folder, an unreadable file, or two files with the same name in different
            // subfolders, since SortedList.Add rejects duplicate keys.
            try {
                _Sound = pbEnableSound;

                //Soundpfad
                _SoundPath = psSoundPath;

                //bis zu 100 memWaves anlegen
                string[] oFilePathList = Directory.GetFiles(_SoundPath, "*.wav", SearchOption.AllDirectories);
                int i = 1;
                foreach (string sFilePath in oFilePathList) {
                    if (i > 100) {
                        break;
                    }
                    AddMemSound(sFilePath, Path.GetFileNameWithoutExtension(sFilePath));
                    i++;
                }
            }
            catch {
            }
        }

        //fügt der memWav-Liste ein neues memWav hinzu
        //psPath: Pfad zur wav
        //psKey: Schlüssel unter dem die memWav gespeichert wird
        private void AddMemSound(string psPath, string psKey)
        {
            Stream stream = new StreamReader(psPath).BaseStream;

            if (stream != null)
            {
                // PlaySound with SND_MEMORY reads the wave data straight from this array.
                byte[] bytearr = new byte[(int)stream.Length + 1];
                int offset = 0, count;
                while (offset < stream.Length && (count = stream.Read(bytearr, offset, (int)stream.Length - offset)) > 0)
                    offset += count;

                _Waves.Add(psKey, bytearr);
            }
        }

        //spielt die memWav die unter psKey in der memWav-Liste 
        //abliegt asynchron im Hintergrund ab
        //psKey: Schlüssel unter dem die memWav in der memWav-Liste
        private void PlayMemWav(string psKey)
        {
            uint iPlayType;
            //aktuelles Wave abspielen
            iPlayType = SND_ASYNC | SND_MEMORY | SND_NOSTOP;

            // Unknown keys play nothing.
            if (_Waves.Contains(psKey))
            {
                // The running sound is stopped first. With SND_NOSTOP the next call would
                // otherwise return without playing.
                PlaySound(null, 0, 0);
                PlaySound((byte[])_Waves[psKey], 0, (int)iPlayType);
            }
        }


        public void Play(string psKey)
        {
        }
    }
}
