/*
 * Turns the store content into the byte sequence that ItemStore hashes for signing. Callers write
 * named values, counts and end markers in a fixed order. Every value is preceded by its
 * length-prefixed name and a one-byte type tag, so different field sequences produce different
 * bytes. Flush must be called before the stream is read.
 */
using System;
using System.IO;
using System.Text;

namespace SignedStoreHandler
{
    /// <summary>
    /// Erzeugt den zu signierenden Inhalt als eindeutigen Binärstrom. Jeder Wert wird mit Feldname,
    /// Typkennung und Länge geschrieben; Zähler und Endmarken trennen die Datensätze.
    /// </summary>
    internal sealed class SignedContentWriter
    {
        /// <summary>
        /// Type tags written ahead of each value; null writes tag 0 with nothing after it, while an
        /// empty string writes tag 1 and length 0, so the two stay distinct.
        /// </summary>
        private const byte _mbNull = 0;
        private const byte _mbString = 1;
        private const byte _mbInt64 = 2;
        private const byte _mbBoolean = 3;
        private const byte _mbCount = 4;
        private const byte _mbEnd = 5;

        private readonly BinaryWriter _moWriter;

        internal SignedContentWriter(Stream poStream)
        {
            // The third argument leaves the caller's stream open, because ItemStore still hashes
            // it after writing.
            _moWriter = new BinaryWriter(poStream, new UTF8Encoding(false), true);
        }

        internal void Write(string psName, string psValue)
        {
            WriteName(psName);
            if (psValue == null)
            {
                _moWriter.Write(_mbNull);
            }
            else
            {
                _moWriter.Write(_mbString);
                // BinaryWriter writes a 7-bit encoded length and then the UTF-8 bytes, so "ab"
                // becomes 2 followed by the two characters.
                _moWriter.Write(psValue);
            }
        }

        internal void Write(string psName, long piValue)
        {
            WriteName(psName);
            _moWriter.Write(_mbInt64);
            _moWriter.Write(piValue);
        }

        internal void Write(string psName, bool pbValue)
        {
            WriteName(psName);
            _moWriter.Write(_mbBoolean);
            _moWriter.Write(pbValue);
        }

        internal void Write(string psName, DateTime? pdValue)
        {
            Write(psName, pdValue.HasValue ? SignedEnvelope.FormatUtc(pdValue.Value) : null);
        }

        internal void WriteCount(int piCount)
        {
            _moWriter.Write(_mbCount);
            _moWriter.Write(piCount);
        }

        internal void WriteEnd()
        {
            _moWriter.Write(_mbEnd);
        }

        internal void Flush()
        {
            _moWriter.Flush();
        }

        private void WriteName(string psName)
        {
            if (string.IsNullOrEmpty(psName))
            {
                throw new ArgumentException("Es wurde kein Feldname angegeben.", nameof(psName));
            }

            // Der Feldname wird mit Längenpräfix in den signierten Inhalt aufgenommen.
            _moWriter.Write(psName);
        }
    }
}
