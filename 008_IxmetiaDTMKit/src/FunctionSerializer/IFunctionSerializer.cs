namespace Ixmetia.DTMKit.FunctionSerializer
{
    public interface IFunctionSerializer
    {
        // für manuelles Serializer einbinden xmlscheme ohne Reader
        string SerializeFunctionContent();
        /// <summary>
        /// Counterpart of SerializeFunctionContent that takes the content as an XML string.
        /// </summary>
        bool DeserializeFunctionContent(string xmlContent);
    }
}
