namespace EFTConnectV3
{
    /// <summary>
    /// The program's JSON reader: JSONDecoderEx decoded at once, with keys in any case. The
    /// get_GetX forms are the same reads as GetX, for the callers that use that form.
    /// </summary>
    public class SimpleJSONRead : JSONDecoderEx
    {
        public SimpleJSONRead(string szJSON) : base(szJSON)
        {
            Decode();
        }

        public bool GetBool(string szKey) => GetBoolean(szKey);

        public string get_GetString(string szKey) => GetString(szKey);

        public int get_GetInteger(string szKey) => GetInteger(szKey);

        public double get_GetDouble(string szKey) => GetDouble(szKey);

        public bool get_GetBool(string szKey) => GetBoolean(szKey);
    }
}
