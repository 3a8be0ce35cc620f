/*
 * Holds shared symbol characters and a date/time format pattern; both markdown converters put the
 * bullet character and a space before bulleted elements.
 */
namespace PriraLix
{
    public class Constants
    {
        public const  char   _okCharacter        = '\u2705'; //✅
        public const  char   _nokCharacter       = '\u274C'; //❌
        public const  char   _warningCharacter   = '\u26A0'; //⚠
        public const  char   _bulletListCharacter= '\u2022'; //•
        public const  char   _pausedCharacter    = '\u23F8'; //⏸
        public const string DateTimeFormat = "M/d/y h:mm:ss tt UTC";
    }
}
