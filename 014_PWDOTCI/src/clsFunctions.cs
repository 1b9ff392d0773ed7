/*
 * Looks up one entry of a resx resource reader by exact, case-sensitive key, and returns a
 * caller-supplied default when no entry matches.
 */
using System.Resources;
using System.Collections;


namespace PWDO_TCI
{
	internal class clsFunctions
	{
		static internal object GetEntry(ResXResourceReader resxml, string key, object defval)
		{
			object l_RetVal = defval;
			// This is a linear scan that stops at the first matching key.
			foreach (DictionaryEntry entry in resxml)
			{
				if (((string) entry.Key) == key)
				{
					l_RetVal = entry.Value;
					break;
				}
			}
		
			return l_RetVal;
		}
	}
}
