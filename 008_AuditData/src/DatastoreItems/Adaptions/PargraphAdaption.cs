/*
 * Stores a paragraph block's text together with a marginal title and a marginal text, on top of
 * the inherited Style. All three are plain strings kept exactly as assigned.
 */
using System;
using ValbeTo;

namespace AuditData.DatastoreItems.Adaptions
{
    [Serializable()]
    public sealed class PargraphAdaption : BaseDocumentAdaption
    {
        public string Text
        {
            get
            {
                return _Text;
            }
            set
            {
                _Text = value;
            }
        }

        public string MarginalieTitle
        {
            get
            {
                return _MarginalieTitle;
            }
            set
            {
                _MarginalieTitle = value;
            }
        }

        public string MarginalieText
        {
            get
            {
                return _MarginalieText;
            }
            set
            {
                _MarginalieText = value;
            }
        }

        /// <summary>
        /// All three strings start null, so a new instance has no text at all rather than empty
        /// text.
        /// </summary>
        private string _Text;

        private string _MarginalieTitle;

        private string _MarginalieText;

        public PargraphAdaption()
        {
        }
    }
}
