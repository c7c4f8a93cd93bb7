using System;

namespace TORTERIO.TORTERIOTools
{
    public static class TORTERIOString
    {
        /// <summary>The Index-th part (from 0) of Text split at Separator, "" if there is none.</summary>
        public static string TORTERIO_StringPart(string Text, int Index, string Separator)
        {
            string[] parts = Text.Split(new[] { Separator }, StringSplitOptions.None);
            return Index >= 0 && Index < parts.Length ? parts[Index] : "";
        }
    }
}
