using System;

namespace Melretro.RADIUS.Common
{
    /// <summary>
    /// Reads space separated fields of a configuration line; runs of spaces are one separator.
    /// </summary>
    public static class TextParser
    {
        /// <summary>
        /// The field at Index (1 based), or an empty string when the line has fewer fields.
        /// </summary>
        public static string GetTextParam(string Line, int Index)
        {
            string[] fields = Line.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            return Index >= 1 && Index <= fields.Length ? fields[Index - 1] : string.Empty;
        }

        /// <summary>
        /// The field at Index as a number; 0 when it is missing or not numeric.
        /// </summary>
        public static int GetNumericParam(string Line, int Index)
        {
            int value;
            return int.TryParse(GetTextParam(Line, Index), out value) ? value : 0;
        }
    }
}
