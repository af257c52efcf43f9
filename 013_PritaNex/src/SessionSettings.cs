/*
 * Holds values kept for the current session: the start folder for the plan open and save dialogs,
 * plus numeric and string key/value lists. Values are read with a caller-given default and written
 * as an overwrite.
 */
namespace PritaNex
{

    public class SessionSettings
    {
        public string OpenAndSavePlanInitialDirectory = "";

        public SerializableDictionary<string, long> NumericValueList = new SerializableDictionary<string, long>();

        public SerializableDictionary<string, string> StringValueList = new SerializableDictionary<string, string>();


        /// <summary>
        /// Returns plDefaultValue when the key is absent; reading never stores anything.
        /// </summary>
        public long GetNumericValue(string psKey, long plDefaultValue)
        {
            long rslt = plDefaultValue;
            if (NumericValueList.ContainsKey(psKey))
            {
                rslt = NumericValueList[psKey];
            }

            return rslt;
        }

        /// <summary>
        /// Removes any existing entry before Add, because Add alone throws on a duplicate key;
        /// SetStringValue does the same.
        /// </summary>
        public void SetNumericValue(string psKey, long plValue)
        {
            if (NumericValueList.ContainsKey(psKey))
                NumericValueList.Remove(psKey);
            NumericValueList.Add(psKey, plValue);
        }

        public string GetStringValue(string psKey, string psDefaultValue)
        {
            string rslt = psDefaultValue;
            if (StringValueList.ContainsKey(psKey))
            {
                rslt = StringValueList[psKey];
            }

            return rslt;
        }

        public void SetStringValue(string psKey, string psValue)
        {
            if (StringValueList.ContainsKey(psKey))
                StringValueList.Remove(psKey);
            StringValueList.Add(psKey, psValue);
        }
    }
}
