/*
 * Converts parameter values between .NET objects, byte arrays and hex strings according to
 * ParameterDataType. Numbers are written big-endian in the size given by
 * GetParameterDataTypeByteSize, and the little-endian variant reverses that result. String and
 * PackedString values go through GetValueAsBytesForHartDtm, which pads or packs them into a
 * caller-given byte length. Reading back, ConvertHexStringArrayToParameterValue parses the hex
 * into host-order bytes for GetNumeralValueFromLittleEndianBytes, or decodes text and trims
 * trailing spaces. Unsupported types surface as exceptions, while ParseDataType logs its failures
 * and falls back to None.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Ixmetia.ProtocolContract;
using Ixmetia.DTMKit.Trace;
using Ixmetia.DTMKit.Util;
using Encoding = Ixmetia.DTMKit.Util.Encoding;

namespace Ixmetia.DTMKit.DeviceDescription
{
    using Array = System.Array;
    /// <summary>
    /// All members are static and keep no state between calls.
    /// </summary>
    public class ParameterDataTypeUtil
    {


        /// <summary>
        /// Returns the length in byte for the data type
        /// </summary>
        /// <param name="dataType"></param>
        /// <returns></returns>
        public static byte GetParameterDataTypeByteSize(ParameterDataType dataType)
        {
            // Returns 0 for types with no fixed size.
            switch (dataType)
            {
                // Enum8 takes one byte while Enum takes two, matching the 16-bit branch used for
                // Enum in GetNumeralValueAsBigEndianBytes.
                case ParameterDataType.Int8:
                case ParameterDataType.UInt8:
                case ParameterDataType.Enum8:
                case ParameterDataType.Boolean:
                    return 1;
                case ParameterDataType.Int16:
                case ParameterDataType.UInt16:
                case ParameterDataType.Enum:
                    return 2;
                case ParameterDataType.Int32:
                case ParameterDataType.UInt32:
                case ParameterDataType.Float32:
                    return 4;
                case ParameterDataType.UInt64:
                case ParameterDataType.Int64:
                case ParameterDataType.Float64:
                    return 8;
                // UInt24 is the only three-byte type; the conversions widen it to four bytes and
                // cut it back.
                case ParameterDataType.UInt24:
                    return 3;
                case ParameterDataType.None:
                case ParameterDataType.PackedString:
                case ParameterDataType.String:
                    return 0;
                default:
                    // Reached by any data type not listed above.
                    throw new ArgumentOutOfRangeException("dataType", "Unknown datatype.");
            }
        }

        /// <summary>
        /// Convert.ToString turns null into an empty string, so a null value yields an empty array;
        /// the byte count depends on the encoding passed in.
        /// </summary>
        public static byte[] GetStringAsBytes(object value, System.Text.Encoding encoding)
        {
            string valueAsString = Convert.ToString(value);
            byte[] bytes = encoding.GetBytes(valueAsString);
            return bytes;
        }

        /// <summary>
        /// Returns a parameters value in bytes of the length of its datatype.
        /// Integer values are stored in a little endian byte sequence.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="parameterDataType"></param>
        /// <returns></returns>
        public static byte[] GetNumeralValueAsLittleEndianBytes(object value, ParameterDataType parameterDataType)
        {
            // The big-endian result is reversed on every host, so this always returns
            // little-endian bytes; for example, UInt16 0x1234 gives { 0x34, 0x12 }.
            byte[] bytes = GetNumeralValueAsBigEndianBytes(value, parameterDataType);
            Array.Reverse(bytes); // to little endian
            return bytes;
        }

        /// <summary>
        /// Returns a parameters value in bytes of the length of its datatype.
        /// Integer values are stored in a big endian byte sequence.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="parameterDataType"></param>
        /// <returns></returns>
        public static byte[] GetNumeralValueAsBigEndianBytes(object value, ParameterDataType parameterDataType)
        {
            // None and the two string types are rejected here, before IsSignedParameter, which
            // would throw for them with a different message.
            if (parameterDataType == ParameterDataType.None)
                throw new ArgumentOutOfRangeException("parameterDataType", "No data type specified!");

            // Strings have no fixed size in this scheme; GetValueAsBytesForHartDtm handles them
            // with an explicit length.
            if (parameterDataType == ParameterDataType.String || parameterDataType == ParameterDataType.PackedString)
                throw new ArgumentOutOfRangeException("parameterDataType", "This method supports no String or PackedString data types. Use method GetValueAsBytesForHartDtm instead.");
            

            byte[] bytes;

            // Signed here includes Float32, Float64 and Enum, so those types take the first
            // switch.
            if (IsSignedParameter(parameterDataType))
            {
                switch (parameterDataType)
                {
                    // Casting the sbyte keeps its two's-complement bit pattern; for example, -1
                    // becomes 0xFF.
                    case ParameterDataType.Int8:// 1 byte  (8 Bit)  
                        {
                            sbyte numericValue = Convert.ToSByte(value);
                            bytes = new byte[] { (byte)numericValue };
                            break;
                        }
                    // Enum is written as a signed 16-bit integer, so an enum value above 32767
                    // makes Convert.ToInt16 throw OverflowException.
                    case ParameterDataType.Enum:
                    case ParameterDataType.Int16:// 2 byte (16 Bit)
                        bytes = BitConverter.GetBytes(Convert.ToInt16(value));
                        break;
                    case ParameterDataType.Int32:// 4 byte (32 Bit)
                        bytes = BitConverter.GetBytes(Convert.ToInt32(value));
                        break;
                    case ParameterDataType.Int64:// 8 byte (64 Bit)
                        bytes = BitConverter.GetBytes(Convert.ToInt64(value));
                        break;
                    // Floats go through BitConverter, so the bytes are the IEEE 754 bit pattern,
                    // which the reversal below turns big-endian; for example, 1.0f becomes { 0x3F,
                    // 0x80, 0x00, 0x00 }.
                    case ParameterDataType.Float32: // 4 byte (32 Bit)
                        bytes = BitConverter.GetBytes(Convert.ToSingle(value));
                        break;
                    case ParameterDataType.Float64:
                        // 8 byte (64 Bit)
                        bytes = BitConverter.GetBytes(Convert.ToDouble(value));
                        break;
                    default:
                        throw new ArgumentException(string.Format("ParameterDataType '{0}' not supported for this method.", parameterDataType));
                }
            }
            else
            {
                switch (parameterDataType)
                {
                    case ParameterDataType.Boolean: // 1 byte (8 Bit)
                        // BitConverter writes a single byte here: 1 for true and 0 for false.
                        bytes = BitConverter.GetBytes(Convert.ToBoolean(value));
                        break;
                    case ParameterDataType.UInt8:// 1 byte (8 Bit)
                    case ParameterDataType.Enum8:
                        {
                            byte numericValue = Convert.ToByte(value);
                            bytes = new byte[] { numericValue };
                            break;
                        }
                    case ParameterDataType.UInt16:// 2 byte (16 Bit)
                        bytes = BitConverter.GetBytes(Convert.ToUInt16(value));
                        break;
                    case ParameterDataType.UInt32:// 4 byte (32 Bit)
                        bytes = BitConverter.GetBytes(Convert.ToUInt32(value));
                        break;
                    case ParameterDataType.UInt64:// 8 byte (64 Bit)
                        bytes = BitConverter.GetBytes(Convert.ToUInt64(value));
                        break;
                    case ParameterDataType.UInt24:// 3 byte (24 Bit)
                        {
                            // The value is converted as a UInt32 and its fourth byte dropped. On a
                            // little-endian host, 0xABCDEF gives { 0xEF, 0xCD, 0xAB, 0x00 }, and
                            // the first three bytes are kept. The reversal below then yields {
                            // 0xAB, 0xCD, 0xEF }. Bits above the lowest 24 are not kept.
                            byte[] tempBytes = BitConverter.GetBytes(Convert.ToUInt32(value));
                            bytes = new byte[]{tempBytes[0],tempBytes[1],tempBytes[2]};
                            break;
                        }
                    default:
                        throw new ArgumentException(string.Format("ParameterDataType '{0}' not supported for this method.", parameterDataType));
                }
            }

            // This is neccessary because calling a converter .ToSomething throws an exception when what
            // ever we want to convert is out of range and only the byte array of the value is grabbed from the memory!
            if(BitConverter.IsLittleEndian)
                Array.Reverse(bytes); // to big endian

            // The array length equals GetParameterDataTypeByteSize for the type in every branch
            // above.
            return bytes;
        }


        /// <summary>
        /// Returns a parameters value in bytes of the byte length defined by datatype.   
        /// Integer values are stored in a big endian byte sequence.
        /// Byte order is little endian for operating system and csharp only.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="parameterDataType"></param>
        /// <returns></returns>
        public static byte[] GetValueAsBytesForHartDtm(object value, ParameterDataType parameterDataType, int byteLength)
        {
            // Strings are sized to byteLength; numeral types ignore byteLength and return their
            // fixed-size big-endian bytes.
            if (IsStringOrPackedString(parameterDataType))
            {
                return GetStringValueAsBytesForHartDtm(Convert.ToString(value), parameterDataType, byteLength);
            }
            else
            {
                // The numeral result is big-endian regardless of host byte order.
                byte[] bytes = GetNumeralValueAsBigEndianBytes(value, parameterDataType);
                return bytes;
            }
        }

        private static byte[] GetStringValueAsBytesForHartDtm(string stringValue, ParameterDataType parameterDataType, int byteLength)
        {
            // The packed branch turns byteLength into a maximum character count using integer
            // division, rejects longer text, then builds a packed hex string and converts it to
            // bytes.
            if (IsPackedString(parameterDataType))
            {
                // convert the max count of bytes into the max count of packed string characters
                int maxCountOfCharactersOfPackedString = byteLength * PackedString.CharacterCountPer3Bytes / PackedString.BytesCountPer4Characters;
                // Check whether the string value fits into the byte array with the max count of packed string characters
                if (stringValue.Length > maxCountOfCharactersOfPackedString)
                {
                    throw new Exception(string.Format("The packed string '{0}' exceeds its max valid length({1}).", stringValue, maxCountOfCharactersOfPackedString));
                }
                else
                {
                    return Ixmetia.DTMKit.Util.String.ConvertHexStringToBytes(PackedString.ConvertStringToPackedHexString(stringValue, byteLength));
                }

            }
            else if (IsString(parameterDataType))
            {
                // For plain strings each character takes one byte, so the limit equals byteLength;
                // for example, with byteLength 8 a nine-character value throws.
                int maxCountOfCharactersOfPackedString = byteLength;
                // Check whether the string value fits into the byte array with the max count of packed string characters
                if (stringValue.Length > maxCountOfCharactersOfPackedString)
                {
                    throw new Exception(string.Format("The string '{0}' exceeds its max valid length({1}).", stringValue, maxCountOfCharactersOfPackedString));
                }
                else
                {
                    // Ensure that the string has the exact length that is needed.
                    // Thereby add question characters to an empty string...
                    if (stringValue == null || stringValue.Length == 0)
                    {
                        // Appends one character per pass until the string is exactly byteLength
                        // long, so with byteLength 4 an empty value becomes four filler
                        // characters.
                        while (stringValue.Length < maxCountOfCharactersOfPackedString)
                        {
                            stringValue += Encoding.IsoLatin1.GetString(new byte[] { 0x3f });
                        }
                    }
                    else
                    {
                        // ...or zero characters
                        while (stringValue.Length < maxCountOfCharactersOfPackedString)
                        {
                            // For example, "AB" with byteLength 4 gains two characters and encodes
                            // to four bytes.
                            stringValue += Encoding.IsoLatin1.GetString(new byte[] { 0x00 });
                        }
                    }

                    // Latin-1 is a single-byte encoding, so the array holds byteLength entries.
                    return Ixmetia.DTMKit.Util.Encoding.IsoLatin1.GetBytes(stringValue);
                }
            }
            else
            {
                // Reached only with a numeral type; the public entry point calls this method only
                // after IsStringOrPackedString returned true.
                throw new Exception("Internal fatal error: This execution path should never be executed! Method can only be used for String or PackedString data types.");
            }
        }

        /// <summary>
        /// Float32, Float64 and Enum count as signed. None, String and PackedString reach the
        /// default case and throw, so call this only for numeral types.
        /// </summary>
        public static bool IsSignedParameter(ParameterDataType parameterDataType)
        {
            switch (parameterDataType)
            {
                case ParameterDataType.Int8:
                case ParameterDataType.Int16:
                case ParameterDataType.Int32:
                case ParameterDataType.Float32:
                case ParameterDataType.Float64:
                case ParameterDataType.Enum:
                case ParameterDataType.Int64:
                    return true;
                case ParameterDataType.Boolean:
                case ParameterDataType.UInt8:
                case ParameterDataType.UInt16:
                case ParameterDataType.UInt32:
                case ParameterDataType.Enum8:
                case ParameterDataType.UInt24:
                case ParameterDataType.UInt64:
                    return false;
                default:
                    throw new ArgumentOutOfRangeException(string.Format("ParameterDataType '{0}' not supported for this method.", parameterDataType));
            }
        }

        public static bool IsStringOrPackedString(ParameterDataType parameterDataType)
        {
            if (parameterDataType == ParameterDataType.String || parameterDataType == ParameterDataType.PackedString)
                return true;
            return false;
        }

        public static bool IsPackedString(ParameterDataType parameterDataType)
        {
            if (parameterDataType == ParameterDataType.PackedString)
                return true;
            return false;
        }

        public static bool IsString(ParameterDataType parameterDataType)
        {
            if (parameterDataType == ParameterDataType.String)
                return true;
            return false;
        }

        /// <summary>
        /// Null or empty input returns null without logging. Any exception during conversion is
        /// logged with its full text and rethrown by the bare throw, which keeps its stack trace.
        /// </summary>
        public static object ConvertHexStringArrayToParameterValue(string[] hexStringArrayBigEndian, ParameterDataType parameterDataType)
        {
            object parameterValue = null;

            try
            {

                if (hexStringArrayBigEndian == null || hexStringArrayBigEndian.Length < 1)
                    return parameterValue;

                // hexValue feeds the String branch, the error message and the numeric parse; the
                // PackedString branch decodes from the array itself.
                string hexValue = Ixmetia.DTMKit.Util.String.ConvertStringArrayToString(hexStringArrayBigEndian);

                // If PackedString or String, <parameterValue> has a special value that is encoded as a string
                // and not as a number
                if (IsStringOrPackedString(parameterDataType))
                {
                    // PackedString and String exclude each other, so only one of these two
                    // assignments runs, and its result is then trimmed of trailing space
                    // characters.
                    if (IsPackedString(parameterDataType))
                    {
                        parameterValue = PackedString.ConvertPackedStringToString(hexStringArrayBigEndian);
                    }

                    if (IsString(parameterDataType))
                    {
                        parameterValue = Ixmetia.DTMKit.Util.String.ConvertHexStringToIsoLatin1(hexValue);
                    }
                    parameterValue = ParameterDataTypeUtil.RemoveSpaceCharactersFromTheEnd(Convert.ToString(parameterValue));
                }
                else
                {
                    // Rejects arrays with more elements than the type's byte size, such as three
                    // elements for Int16. Eight-byte types are then parsed as UInt64 and all
                    // others as Int32. For Int16, "FFFF" parses to 65535, giving { 0xFF, 0xFF,
                    // 0x00, 0x00 } on a little-endian host, and ToInt16 reads the first two bytes
                    // as -1.
                    if (IsValueInParameterDataTypeRange(hexStringArrayBigEndian, parameterDataType) == false)
                    {
                        string msg = "Error on converting hex string array to parametervalue!\nMaybe the value is not in the range of valid values according to its datatype.";
                        if (hexValue != null)
                            msg += string.Format("hexValue={0}, parameterDataType={1}", hexValue, parameterDataType);

                        throw new Exception(msg);
                    }

                    // parse to bytes
                    byte[] bytes = GetParameterDataTypeByteSize(parameterDataType) == 8
                        ? BitConverter.GetBytes(UInt64.Parse(hexValue, System.Globalization.NumberStyles.HexNumber))
                        : BitConverter.GetBytes(Int32.Parse(hexValue, System.Globalization.NumberStyles.HexNumber));
                    
                    // Little endian byte sequence for operating system and csharp only!
                    if (BitConverter.IsLittleEndian == false)
                        Array.Reverse(bytes);

                    // convert the bytes to an object of its datatype
                    parameterValue = GetNumeralValueFromLittleEndianBytes(bytes, parameterDataType);
                }

            }
            catch (Exception e)
            {
                KitLogger.GetErrorLogger().Error(e.ToString());
                throw;
            }

            return parameterValue;
        }

        /// <summary>
        /// Method returns a value object of a certain datatype from its byte.
        /// </summary>
        /// <param name="littleEndianBytes"></param>
        /// <param name="parameterDataType"></param>
        /// <returns></returns>
        public static object GetNumeralValueFromLittleEndianBytes(byte[] littleEndianBytes, ParameterDataType parameterDataType)
        {
            object parameterValue = null;

            // None gives null rather than an exception; the string types reach the default case
            // and throw.
            if (parameterDataType == ParameterDataType.None)
                return null;


            // On a big-endian host the caller's array itself is reversed, because this local
            // refers to the same array.
            byte[] bigEndianBytes = littleEndianBytes;
            if (BitConverter.IsLittleEndian == false)
                Array.Reverse(bigEndianBytes);

            // Each case reads from index 0 and only as many bytes as its type needs, so the four-
            // or eight-byte arrays built from a hex parse also work for shorter types. An array
            // shorter than the type needs makes BitConverter throw.
            switch (parameterDataType)
            {
                // easy conversion needs simple
                case ParameterDataType.Boolean:
                    // Only index 0 is read, and any nonzero byte gives true.
                    parameterValue = BitConverter.ToBoolean(bigEndianBytes, 0);
                    break;
                case ParameterDataType.Int8:
                    // looks a bit strange, but the compiler needs the cast
                    parameterValue = (sbyte)bigEndianBytes[0];
                    break;
                case ParameterDataType.UInt8:
                case ParameterDataType.Enum8:
                    parameterValue = bigEndianBytes[0];
                    break;
                case ParameterDataType.Int16:
                case ParameterDataType.Enum:
                    parameterValue = BitConverter.ToInt16(bigEndianBytes, 0);
                    break;
                case ParameterDataType.UInt16:
                    parameterValue = BitConverter.ToUInt16(bigEndianBytes, 0);
                    break;
                case ParameterDataType.Int32:
                    parameterValue = BitConverter.ToInt32(bigEndianBytes, 0);
                    break;
                case ParameterDataType.UInt32:
                    parameterValue = BitConverter.ToUInt32(bigEndianBytes, 0);
                    break;
                case ParameterDataType.UInt24:
                    // A one- to three-byte input is first widened to four bytes. On a
                    // little-endian host, { 0xEF, 0xCD, 0xAB } reads as 0x00ABCDEF, which is
                    // 11259375.
                    bigEndianBytes = ConvertUInt24BytesToUInt32Bytes(bigEndianBytes);
                    parameterValue = BitConverter.ToUInt32(bigEndianBytes, 0);
                    break;
                case ParameterDataType.Int64:
                    parameterValue = BitConverter.ToInt64(bigEndianBytes, 0);
                    break;
                case ParameterDataType.UInt64:
                    parameterValue = BitConverter.ToUInt64(bigEndianBytes, 0);
                    break;
                case ParameterDataType.Float32:
                    parameterValue = BitConverter.ToSingle(bigEndianBytes, 0);
                    break;
                case ParameterDataType.Float64:
                    parameterValue = BitConverter.ToDouble(bigEndianBytes, 0);
                    break;

                default:
                    throw new ArgumentOutOfRangeException("parameterDataType", "Use this method only for numeral data types.");
            }

            return parameterValue;

        }

        private static string RemoveSpaceCharactersFromTheEnd(string value)
        {
            string retVal = value;
            // Drops the last character while it equals Util.String.SpaceCharacterString,
            // recomputing the end index after each removal; a string made only of that character
            // ends up empty.
            int start = retVal.Length - 1;

            // Remove spaces at the end of the string
            while (retVal.Length > 0 && retVal.Substring(start) == Ixmetia.DTMKit.Util.String.SpaceCharacterString)
            {
                retVal = retVal.Remove(start, 1);

                // End of the string has moved due to removing the above sign
                start = retVal.Length - 1;
            }

            return retVal;
        }


        private static bool IsValueInParameterDataTypeRange(string[] hexStringArray, ParameterDataType parameterDataType)
        {
            if (ParameterDataTypeUtil.IsStringOrPackedString(parameterDataType))
            {
                return true;
            }

            // Only the element count is compared with the byte size, so fewer elements than bytes
            // pass, such as one element for Int32.
            if (ParameterDataTypeUtil.GetParameterDataTypeByteSize(parameterDataType) < hexStringArray.Length)
                return false;

            return true;
        }

        public static byte[] ConvertUInt24BytesToUInt32Bytes(byte[] uint24Bytes)
        {
            // More than four bytes throws; exactly four bytes are returned as the same array
            // rather than a new one.
            if(uint24Bytes.Length > GetParameterDataTypeByteSize(ParameterDataType.UInt32))
                throw new Exception("Can not convert UInt24 byte array to UInt32 byte array.\nThe given UInt24 array is to big.");

            if (GetParameterDataTypeByteSize(ParameterDataType.UInt32) == uint24Bytes.Length)
                return uint24Bytes;

            byte[] uint32Bytes = new byte[GetParameterDataTypeByteSize(ParameterDataType.UInt32)];
            // On little-endian systems the input goes to the start of a zeroed four-byte array,
            // for example { 0xEF, 0xCD, 0xAB } becomes { 0xEF, 0xCD, 0xAB, 0x00 }; otherwise
            // it goes to the end.
            int idx = uint24Bytes.Length;
            // A zero-length input leaves idx at 0 and yields four zero bytes on any host.
            if (uint24Bytes.Length == 1)
                idx = uint32Bytes.Length - 1;
            if (uint24Bytes.Length == 2)
                idx = uint32Bytes.Length - 2;
            if (uint24Bytes.Length == 3)
                idx = uint32Bytes.Length - 3;
            uint24Bytes.CopyTo(uint32Bytes, BitConverter.IsLittleEndian ? 0 : idx);
            return uint32Bytes;
        }

        public static ParameterDataType ParseDataType(string dataTypeString)
        {
            // Null or empty input returns None without logging. Other text goes to Enum.Parse,
            // which here is case-sensitive and also accepts a numeric string such as "3", even
            // when no member has that value.
            if (dataTypeString != null && dataTypeString.Length > 0)
            {
                try
                {
                    return (ParameterDataType)Enum.Parse(typeof(ParameterDataType), dataTypeString);
                }
                catch (Exception)
                {
                    // The failure is logged and swallowed, so callers see None just as they do for
                    // empty input.
                    string msg = string.Format("Couldn't parse parameter data type string '{0}' as type of ParameterDataType", dataTypeString);
                    KitLogger.GetErrorLogger().Error(msg);
                }
            }

            return ParameterDataType.None;
        }

        public static Type GetDotNetType(ParameterDataType parameterDataType)
        {
            // Types not listed here, including Boolean, Float64 and Enum, throw. UInt24 shares
            // uint with UInt32, and Enum8 shares byte with UInt8.
            switch (parameterDataType)
            {
                // easy conversion needs simple
                case ParameterDataType.Int8:
                    return typeof(sbyte);
                case ParameterDataType.Int16:
                    return typeof(short);
                case ParameterDataType.Int32:
                    return typeof(int);
                case ParameterDataType.Int64:
                    return typeof(long);
                case ParameterDataType.Float32:
                    return typeof(float);
                case ParameterDataType.UInt8:
                case ParameterDataType.Enum8:
                    return typeof(byte);
                case ParameterDataType.UInt16:
                    return typeof(ushort);
                case ParameterDataType.UInt32:
                case ParameterDataType.UInt24:
                    return typeof(uint);
                case ParameterDataType.UInt64:
                    return typeof(ulong);

                default:
                    throw new ArgumentOutOfRangeException(string.Format("ParameterDataType '{0}' not supported for this method.", parameterDataType));
            }
        }

    }
}
