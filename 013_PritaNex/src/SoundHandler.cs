/*
 * Loads up to 100 WAV files from a folder tree into memory, keyed by file name without extension,
 * and plays them from memory through the Windows winmm PlaySound API.
 */
using System;
using System.Collections;
using System.IO;
using System.Runtime.InteropServices;

namespace PritaNex
{

    public class SoundHandler
    {
        const uint SND_SYNC = 0x0000;
        const uint SND_ASYNC = 0x0001;
        const uint SND_MEMORY = 0x0004;
        const uint SND_LOOP = 0x0008;
        const uint SND_NOSTOP = 0x0010;

        string _SoundPath;

        bool _Sound;
        [DllImport("winmm.dll", CharSet = CharSet.Auto)]
        static extern int PlaySound(byte[] data, int hmod, int flags);


        /// <summary>
        /// Maps each key to the whole file content as a byte array, which PlaySound reads directly
        /// when SND_MEMORY is set.
        /// </summary>
        readonly SortedList _Waves = new SortedList();
        void AddMemSound(string psPath, string psKey)
        {
            Stream W = new StreamReader(psPath).BaseStream;
            if (W != null)
            {
                // The buffer is one byte larger than the file. The loop keeps reading until the
                // file length is filled or Read returns 0.
                var barray = new byte[(int)W.Length + 1];
                int offset = 0, count;
                while (offset < W.Length && (count = W.Read(barray, offset, (int)W.Length - offset)) > 0)
                    offset += count;
                _Waves.Add(psKey, barray);
            }
        }


        void PlayMemWav(string psKey)
        {
            uint Flags = SND_ASYNC | SND_MEMORY | SND_NOSTOP;
            if (_Waves.Contains(psKey))
            {
                // Calling PlaySound with null data stops any sound still playing before the new
                // one starts asynchronously.
                PlaySound(null, 0, 0);
                PlaySound((byte[])_Waves[psKey], 0, (int)Flags);
            }

        }


        /// <summary>
        /// Any error is swallowed and simply ends the loading, keeping the sounds already added.
        /// This covers a missing folder, an unreadable file, or two files with the same name, since
        /// SortedList.Add throws on a duplicate key. The counter starting at 1 caps loading at 100
        /// files.
        /// </summary>
        public SoundHandler(string psSoundPath, bool pbEnableSound)
        {
            try
            {
                _Sound = pbEnableSound;
                _SoundPath = psSoundPath;
                string[] FileList = Directory.GetFiles(_SoundPath, "*.wav", SearchOption.AllDirectories);

                int i = 1;
                foreach (string File in FileList)
                {
                    if (i > 100)
                        break;
                    AddMemSound(File, Path.GetFileNameWithoutExtension(File));
                    i++;
                }
            }
            catch
            {
            }
        }

        public void Play(string psKey)
        {
        }
    }
}
