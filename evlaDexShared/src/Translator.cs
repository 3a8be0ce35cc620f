/*
 * Resolves a text token to the notification text for one language, falling back to English and
 * then to the token's own name. The lookup uses a single in-memory table keyed first by a
 * two-letter language code and then by token. The culture-based helpers reduce a culture to its
 * two-letter name before they reach the string-based methods. ResetToDefault fills an object's
 * Install, Uninstall and Update string groups by calling Translate once per field with the
 * object's own Culture. The returned strings keep their %Name% placeholders, such as %ProductName%
 * and %DeferralCount%; nothing in this class substitutes them.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;
namespace evlaDex.Shared
{
    /// <summary>
    /// Stateless apart from the read-only language table, so every method can be called in any
    /// order without setup. The only state is built once when the type is first used. Callers check
    /// support with IsLanguageSupported, get single strings with Translate, and refill whole
    /// settings objects with ResetToDefault. Translate never throws for an unknown language or a
    /// missing entry. It falls back instead, so IsLanguageSupported is the only way to learn that a
    /// language has no table of its own.
    /// </summary>
    public static class Translator
    {
        /// <summary>
        /// Answers whether the culture's two-letter language name is a key of the language table.
        /// Region and script are ignored, so "de-DE", "de-AT" and "de-CH" all give the same answer
        /// as "de". A culture whose two-letter name is absent, such as the invariant culture's
        /// "iv", returns false rather than throwing.
        /// </summary>
        public static bool IsLanguageSupported(CultureInfo language)
        {
            // Rejects null here with ArgumentNullException. Without this check the property read
            // on the next line would fail with a NullReferenceException instead of a named
            // argument error.
            if (language == null)
                throw new ArgumentNullException(nameof(language));
            // Delegates to the string overload, so the whitespace check and the case-sensitive key
            // match below also apply to culture input. TwoLetterISOLanguageName yields lower-case
            // codes, which matches the lower-case keys of the table.
            return IsLanguageSupported(language.TwoLetterISOLanguageName);
        }

        /// <summary>
        /// Matches the raw string against the table's keys using the dictionary's default comparer,
        /// which is ordinal and case-sensitive. "fr" returns true, but "FR", "fr-FR" and " fr" all
        /// return false because no trimming, lower-casing or region stripping is done. Unlike
        /// Translate, this method throws on blank input instead of substituting English.
        /// </summary>
        public static bool IsLanguageSupported(string language)
        {
            // Null, empty and whitespace-only strings throw ArgumentException. When language is
            // null, the concatenation treats null as empty, so the message reads " is not a valid
            // argument." with a leading space. For "   " the message starts with those three
            // spaces.
            if (String.IsNullOrWhiteSpace(language))
                throw new ArgumentException(language + " is not a valid argument.", nameof(language));
            // True for every key the table holds, including "xx", whose table is empty. A true
            // result therefore means Translate will not switch the language code. It does not
            // guarantee localized text, because Translate("xx", anything) still ends in the
            // English fallback.
            return _languageDictionary.ContainsKey(language);
        }

        /// <summary>
        /// Resets the localized strings contained on a LocalizedNotificationSettings object to the default English set
        /// </summary>
        /// <param name="localizedStrings">The LocalizedNotificationSettings object</param>
        public static void ResetToDefault(LocalizedNotificationSettings localizedStrings)
        {
            // The null check happens before any intent is processed. Without it, the first call
            // below would repeat the same check, so this mainly makes the failure point obvious.
            if (localizedStrings == null)
                throw new ArgumentNullException(nameof(localizedStrings));
            // Each of the three calls writes a separate string group on the same object, so their
            // order does not change the outcome. Each call rechecks the object for null and goes
            // through the switch. If one call throws, the groups already written stay changed and
            // the later ones are left as they were.
            ResetToDefault(localizedStrings, NotificationIntent.Install);
            // Refreshes only the Uninstall group; the Install group written by the call above is
            // untouched.
            ResetToDefault(localizedStrings, NotificationIntent.Uninstall);
            // Refreshes the Update group last, which completes all six fields for each of the
            // three intents.
            ResetToDefault(localizedStrings, NotificationIntent.Update);
        }

        /// <summary>
        /// Resets the localized strings contained on a LocalizedNotificationSettings object to the default English set for a given intent type only
        /// </summary>
        /// <param name="localizedStrings">The LocalizedNotificationSettings object</param>
        /// <param name="intent">The type of intent (install, uninstall, update)</param>
        public static void ResetToDefault(LocalizedNotificationSettings localizedStrings, NotificationIntent intent)
        {
            // Guards this overload on its own because callers may invoke it directly for one
            // intent, without going through the three-intent overload above.
            if (localizedStrings == null)
                throw new ArgumentNullException(nameof(localizedStrings));
            // Each branch writes the same six fields, Header, MainText, DeferralPolicyCount,
            // DeferralPolicyDate, DefaultActionDefer and DefaultActionProceed, into the group that
            // matches the intent. The source is Translate with the object's Culture, not a fixed
            // English lookup. The resulting text is English only when that culture resolves to
            // "en", or when the resolved table lacks the token.
            switch (intent)
            {
                // Install branch. Only InstallStrings changes, so a caller can reset one intent
                // without losing custom text already set for the other two.
                case NotificationIntent.Install:
                    // If Culture resolves to "sv", Header receives the Swedish sentence with the
                    // %OrganizationName% and %ProductName% placeholders still in it. With a
                    // language that has no table, such as "pt", Translate switches to "en" and
                    // Header gets the English sentence.
                    localizedStrings.InstallStrings.Header = Translate(localizedStrings.Culture,
                        LocalizableString.header_install);
                    // MainText receives the longer explanation that names %ProductName%. Any
                    // earlier custom value on this field is overwritten without a check.
                    localizedStrings.InstallStrings.MainText = Translate(localizedStrings.Culture,
                        LocalizableString.maintext_install);
                    // The count text carries the %DeferralCount% placeholder, not a number.
                    // Filling in the actual count is left to whoever displays the string.
                    localizedStrings.InstallStrings.DeferralPolicyCount = Translate(localizedStrings.Culture,
                        LocalizableString.deferralpolicycount_install);
                    // The token name is spelled deferalpolicydate_install, with one r, and that
                    // spelling is what the table keys use, so it must be kept as is in both places
                    // for the lookup to match.
                    localizedStrings.InstallStrings.DeferralPolicyDate = Translate(localizedStrings.Culture,
                        LocalizableString.deferalpolicydate_install);
                    // Sets the text shown for the defer default action. If Culture resolves to
                    // "xx", Translate finds the empty table and returns the English sentence for
                    // this token.
                    localizedStrings.InstallStrings.DefaultActionDefer = Translate(localizedStrings.Culture,
                        LocalizableString.defaultactiondefer_install);
                    // Last of the six Install fields. After this line every Install field holds a
                    // string from Translate, which never returns null for a defined token.
                    localizedStrings.InstallStrings.DefaultActionProceed = Translate(localizedStrings.Culture,
                        LocalizableString.defaultactionproceed_install);
                    // Ends the Install case so that the Uninstall and Update groups are not
                    // rewritten; C# requires this break because fall-through between non-empty
                    // cases does not compile.
                    break;
                // Uninstall branch; only UninstallStrings is written, with the same six fields as
                // the Install case but using the _uninstall tokens.
                case NotificationIntent.Uninstall:
                    // Header comes from header_uninstall. With Culture resolving to "da", this is
                    // the Danish sentence that still contains %OrganizationName% and
                    // %ProductName%.
                    localizedStrings.UninstallStrings.Header = Translate(localizedStrings.Culture,
                        LocalizableString.header_uninstall);
                    // MainText is taken from maintext_uninstall and replaces whatever was stored
                    // before.
                    localizedStrings.UninstallStrings.MainText = Translate(localizedStrings.Culture,
                        LocalizableString.maintext_uninstall);
                    // The text keeps %DeferralCount% unreplaced, exactly as stored in the table.
                    localizedStrings.UninstallStrings.DeferralPolicyCount = Translate(localizedStrings.Culture,
                        LocalizableString.deferralpolicycount_uninstall);
                    // Uses the single-r token deferalpolicydate_uninstall, matching the key
                    // spelling in every language table.
                    localizedStrings.UninstallStrings.DeferralPolicyDate = Translate(localizedStrings.Culture,
                        LocalizableString.deferalpolicydate_uninstall);
                    // The defer-action text for uninstall; a missing entry in the resolved
                    // language would yield the English entry, and a token absent even from English
                    // would yield the token's name.
                    localizedStrings.UninstallStrings.DefaultActionDefer = Translate(localizedStrings.Culture,
                        LocalizableString.defaultactiondefer_uninstall);
                    // Completes the six Uninstall fields; the Install and Update groups are
                    // unaffected by this branch.
                    localizedStrings.UninstallStrings.DefaultActionProceed = Translate(localizedStrings.Culture,
                        LocalizableString.defaultactionproceed_uninstall);
                    // Stops after the Uninstall group so that the Update case below is not run as
                    // well.
                    break;
                // Update branch; fills UpdateStrings from the _update tokens in the same field
                // order as the other two cases.
                case NotificationIntent.Update:
                    // Header comes from header_update. For a culture such as "de-AT", the
                    // two-letter name "de" selects the German table.
                    localizedStrings.UpdateStrings.Header = Translate(localizedStrings.Culture,
                        LocalizableString.header_update);
                    // MainText for the update flow, with %ProductName% still present for later
                    // substitution.
                    localizedStrings.UpdateStrings.MainText = Translate(localizedStrings.Culture,
                        LocalizableString.maintext_update);
                    // The count sentence for updates; %DeferralCount% is passed through verbatim.
                    localizedStrings.UpdateStrings.DeferralPolicyCount = Translate(localizedStrings.Culture,
                        LocalizableString.deferralpolicycount_update);
                    // Again the single-r token name deferalpolicydate_update, which must match the
                    // key spelling in the tables.
                    localizedStrings.UpdateStrings.DeferralPolicyDate = Translate(localizedStrings.Culture,
                        LocalizableString.deferalpolicydate_update);
                    // Defer default-action text for the update flow, resolved with the same
                    // fallback chain as every other field.
                    localizedStrings.UpdateStrings.DefaultActionDefer = Translate(localizedStrings.Culture,
                        LocalizableString.defaultactiondefer_update);
                    // Last Update field; after this line all six Update fields come from
                    // Translate.
                    localizedStrings.UpdateStrings.DefaultActionProceed = Translate(localizedStrings.Culture,
                        LocalizableString.defaultactionproceed_update);
                    // Ends the Update case before the default case.
                    break;
                // Reached for any intent value outside the three named cases, for example an
                // integer cast to NotificationIntent that has no matching member.
                default:
                    // Throws before any field is written, so an invalid intent leaves the settings
                    // object unchanged. The one-argument overload above never reaches this,
                    // because it passes only the three named values.
                    throw new ArgumentOutOfRangeException(nameof(intent));
            }
        }

        /// <summary>
        /// Returns the localized string for a given language (culture info object)
        /// </summary>
        /// <param name="destinationCulture">The destination culture info</param>
        /// <param name="token">The token</param>
        /// <returns>Returns the localized string</returns>
        public static string Translate(CultureInfo destinationCulture, LocalizableString token)
        {
            // Reduces the culture to its two-letter language name, so "nb-NO" becomes "nb" and
            // "en-GB" becomes "en". The string overload then applies all fallbacks. Any region- or
            // script-specific wording is lost, because the table has only one entry per language
            // code.
            return Translate(destinationCulture.TwoLetterISOLanguageName, token);
        }

        /// <summary>
        /// Returns the localized string for a given language (ISO 639-1)
        /// </summary>
        /// <param name="destinationLanguage">The destination ISO 639-1 language</param>
        /// <param name="token">The token</param>
        /// <returns>Returns the localized string</returns>
        public static string Translate(string destinationLanguage, LocalizableString token)
        {
            // Blank input is treated as English rather than rejected, unlike IsLanguageSupported.
            // Translate(null, LocalizableString.day) and Translate("  ", LocalizableString.day)
            // both take this branch and, through the "en" table, return "day".
            if (String.IsNullOrWhiteSpace(destinationLanguage))
                destinationLanguage = "en";
            // Filters token values that are not named members of the enum. (LocalizableString)9999
            // returns an empty string immediately, before any language lookup, so an undefined
            // token never produces the token.ToString() digits that the fallback further down
            // would otherwise return.
            if (!Enum.IsDefined(typeof(LocalizableString), token))
                return String.Empty;
            // Unknown codes switch to English with no error. The match is case-sensitive, so "DE"
            // is treated as unknown and returns English text, not German. This branch guarantees
            // the indexer below finds a key, because the "en" key is present in the table.
            if (!_languageDictionary.ContainsKey(destinationLanguage))
                destinationLanguage = "en";
            // Handles a language whose table lacks the token. "xx" has an empty table, so every
            // defined token takes this path. Translate("xx", LocalizableString.hour) therefore
            // returns the English "hour".
            if (!_languageDictionary[destinationLanguage].ContainsKey(token))
            {
                // Prefers English text for a missing entry. Only when English also lacks the token
                // does the enum member's name come back, for example the literal text "day" for
                // LocalizableString.day. The code therefore never returns null for a defined
                // token.
                if (_languageDictionary["en"].ContainsKey(token))
                    return _languageDictionary["en"][token];
                else
                    return token.ToString();
            }
            // The normal path: the language and the token are both present, so Translate("fi",
            // LocalizableString.minutes) returns "minuuttia". Both indexers are safe here because
            // the earlier checks confirmed both keys.
            return _languageDictionary[destinationLanguage][token];
        }

        /// <summary>
        /// Maps each two-letter language code to a table of token texts, with 12 keys: en, fr, fi,
        /// nl, de, nb, sv, da, cs, no, ja and xx. The English table holds 33 entries: six for each
        /// of the three intents, one conflicting-apps label, three close-and-act labels, three
        /// snooze labels and eight time-unit words. It is the fallback for missing languages and
        /// missing entries, so its "en" key must stay. Translate indexes ["en"] directly, and
        /// removing that key would make those lookups throw KeyNotFoundException. The field is
        /// readonly, but the dictionaries themselves are mutable, and no method here changes them
        /// after construction.
        /// </summary>
        private static readonly Dictionary<string, Dictionary<LocalizableString, string>> _languageDictionary =
            new Dictionary<string, Dictionary<LocalizableString, string>>
            {
                {"en", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% requires the install of %ProductName%." },
                    { LocalizableString.maintext_install,
                        @"To ensure files aren't in use during the install, %ProductName% needs to be closed. Please save your work and close the application to proceed with the install."},
                    { LocalizableString.deferralpolicycount_install, @"You can postpone the install for up to %DeferralCount% time(s)." },
                    { LocalizableString.deferalpolicydate_install, @"You can postpone the install until %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_install,
                        @"If no action is taken before the timer expires the install for %ProductName% will be deferred."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName% will automatically close when the timer expires to complete the install."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% requires the uninstall of %ProductName%." },
                    { LocalizableString.maintext_uninstall,
                        @"To ensure files aren't in use during the uninstall, %ProductName% needs to be closed. Please save your work and close the application to proceed with the uninstall."},
                    { LocalizableString.deferralpolicycount_uninstall, @"You can postpone the uninstall for up to %DeferralCount% time(s)." },
                    { LocalizableString.deferalpolicydate_uninstall, @"You can postpone the uninstall until %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"If no action is taken before the timer expires the uninstall for %ProductName% will be deferred."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% will automatically close when the timer expires to complete the uninstall."},
                    { LocalizableString.header_update, @"%OrganizationName% requires an update for %ProductName%." },
                    { LocalizableString.maintext_update,
                        @"To ensure files aren't in use during the update, %ProductName% needs to be closed. Please save your work and close the application to proceed with the update."},
                    { LocalizableString.deferralpolicycount_update, @"You can postpone the update up to %DeferralCount% time(s)." },
                    { LocalizableString.deferalpolicydate_update, @"You can postpone the update until %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_update,
                        @"If no action is taken before the timer expires the update for %ProductName% will be deferred."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% will automatically close when the timer expires to complete the update."},
                    { LocalizableString.allconflictingapps , "All Conflicting Applications: " },
                    { LocalizableString.closeandinstall , "&Close All and Install" },
                    { LocalizableString.closeanduninstall , "&Close All and Uninstall" },
                    { LocalizableString.closeandupdate , "&Close All and Update" },
                    { LocalizableString.snoozeinstall , "&Snooze Install" },
                    { LocalizableString.snoozeuninstall , "&Snooze Uninstall" },
                    { LocalizableString.snoozeupdate , "&Snooze Update" },
                    { LocalizableString.day , "day" },
                    { LocalizableString.days , "days" },
                    { LocalizableString.hour , "hour" },
                    { LocalizableString.hours , "hours" },
                    { LocalizableString.minute , "minute" },
                    { LocalizableString.minutes , "minutes" },
                    { LocalizableString.second , "second" },
                    { LocalizableString.seconds , "seconds" }
                }},
                {"fr", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% requiert l’installation de %ProductName%." },
                    { LocalizableString.maintext_install,
                        @"Pour s'assurer que les fichiers ne sont pas utilisés pendant l'installation, %ProductName% doit être fermé. Veuillez enregistrer votre travail et fermer l'application pour procéder à l'installation."},
                    { LocalizableString.deferralpolicycount_install, @"Vous pouvez reporter l'installation jusqu'à %DeferralCount% fois." },
                    { LocalizableString.deferalpolicydate_install, @"Vous pouvez reporter l'installation jusqu'au %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_install,
                        @"Si aucune action n'est entreprise avant l'expiration du délai, l'installation de %ProductName% sera différée."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName% se fermera automatiquement à l'expiration du délai pour terminer l'installation."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% requiert la désinstallation de %ProductName%." },
                    { LocalizableString.maintext_uninstall,
                        @"Pour s'assurer que les fichiers ne sont pas utilisés pendant la désinstallation, %ProductName% doit être fermé. Veuillez enregistrer votre travail et fermer l'application pour procéder à la désinstallation"},
                    { LocalizableString.deferralpolicycount_uninstall, @"Vous pouvez différer la désinstallation jusqu'à %DeferralCount% fois." },
                    { LocalizableString.deferalpolicydate_uninstall, @"Vous pouvez reporter la désinstallation jusqu'au %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"Si aucune action n'est entreprise avant l'expiration du délai, la désinstallation de %ProductName% sera différée."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% se fermera automatiquement à l'expiration du délai pour terminer la désinstallation."},
                    { LocalizableString.header_update, @"%OrganizationName% requiert une mise à jour pour %ProductName%." },
                    { LocalizableString.maintext_update,
                        @"Pour s'assurer que les fichiers ne sont pas utilisés pendant la mise à jour, %ProductName% doit être fermé. Veuillez enregistrer votre travail et fermer l'application pour procéder à la mise à jour."},
                    { LocalizableString.deferralpolicycount_update, @"Vous pouvez reporter la mise à jour jusqu'à %DeferralCount% fois." },
                    { LocalizableString.deferalpolicydate_update, @"Vous pouvez reporter la mise à jour jusqu'au %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_update,
                        @"Si aucune action n'est entreprise avant l'expiration du délai, la mise à jour de %ProductName% sera différée."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% se fermera automatiquement lorsque le délai expirera pour terminer la mise à jour."},
                    { LocalizableString.allconflictingapps , "Applications en conflit: " },
                    { LocalizableString.closeandinstall , "&Fermer tout et installer" },
                    { LocalizableString.closeanduninstall , "&Fermer tout et désinstaller" },
                    { LocalizableString.closeandupdate , "&Fermer et mettre à jour" },
                    { LocalizableString.snoozeinstall , "&Différer l’installation" },
                    { LocalizableString.snoozeuninstall , "&Différer la désinstallation" },
                    { LocalizableString.snoozeupdate , "&Différer la mise à jour" },
                    { LocalizableString.day , "jour" },
                    { LocalizableString.days , "jours" },
                    { LocalizableString.hour , "heure" },
                    { LocalizableString.hours , "heures" },
                    { LocalizableString.minute , "minute" },
                    { LocalizableString.minutes , "minutes" },
                    { LocalizableString.second , "seconde" },
                    { LocalizableString.seconds , "secondes" }
                }},
                {"fi", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% vaatii tuotteen %ProductName% asennuksen." },
                    { LocalizableString.maintext_install,
                        @"Jotta voidaan varmistaa, ettei tiedostoja ole käytössä asennuksen aikana, %ProductName% on suljettava. Tallenna työsi ja sulje sovellus jatkaaksesi asennusta."},
                    { LocalizableString.deferralpolicycount_install, @"Voit lykätä asennusta enintään %DeferralCount% kerran/kertaa." },
                    { LocalizableString.deferalpolicydate_install, @"Voit lykätä asennusta %DeferralDate% saakka." },
                    { LocalizableString.defaultactiondefer_install,
                        @"Jos toimiin ei ryhdytä ennen kuin aika päättyy, tuotteen %ProductName% asennus lykätään."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName% sulkeutuu automaattisesti ajan päättyessä asennuksen viimeistelemiseksi."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% vaatii tuotteen %ProductName% asennuksen poistamisen." },
                    { LocalizableString.maintext_uninstall,
                        @"Jotta voidaan varmistaa, ettei tiedostoja ole käytössä asennuksen poistamisen aikana, %ProductName% on suljettava. Tallenna työsi ja sulje sovellus jatkaaksesi asennuksen poistoa."},
                    { LocalizableString.deferralpolicycount_uninstall, @"Voit lykätä asennuksen poistoa enintään %DeferralCount% kerran/kertaa." },
                    { LocalizableString.deferalpolicydate_uninstall, @"Voit lykätä asennuksen poistoa %DeferralDate% saakka." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"Jos toimiin ei ryhdytä ennen kuin aika päättyy, tuotteen %ProductName% asennuksen poisto lykätään."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% sulkeutuu automaattisesti ajan päättyessä asennuksen poistamisen viimeistelemiseksi."},
                    { LocalizableString.header_update, @"%OrganizationName% vaatii tuotteen %ProductName% päivityksen." },
                    { LocalizableString.maintext_update,
                        @"Jotta voidaan varmistaa, ettei tiedostoja ole käytössä päivityksen aikana, %ProductName% on suljettava. Tallenna työsi ja sulje sovellus jatkaaksesi päivitystä."},
                    { LocalizableString.deferralpolicycount_update, @"Voit lykätä päivitystä enintään %DeferralCount% kerran/kertaa." },
                    { LocalizableString.deferalpolicydate_update, @"Voit lykätä päivitystä %DeferralDate% saakka." },
                    { LocalizableString.defaultactiondefer_update,
                        @"Jos toimiin ei ryhdytä ennen kuin aika päättyy, tuotteen %ProductName% päivitys lykätään."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% sulkeutuu automaattisesti ajan päättyessä päivityksen viimeistelemiseksi."},
                    { LocalizableString.allconflictingapps , "Kaikki ristiriidassa olevat sovellukset" },
                    { LocalizableString.closeandinstall , "Sulje kaikki ja asenna" },
                    { LocalizableString.closeanduninstall , "Sulje kaikki ja poista asennus" },
                    { LocalizableString.closeandupdate , "Sulje kaikki ja päivitä" },
                    { LocalizableString.snoozeinstall , "Torkuta asennus" },
                    { LocalizableString.snoozeuninstall , "Torkuta asennuksen poisto" },
                    { LocalizableString.snoozeupdate , "Torkuta päivitys" },
                    { LocalizableString.day , "päivä" },
                    { LocalizableString.days , "päivää" },
                    { LocalizableString.hour , "tunti" },
                    { LocalizableString.hours , "tuntia" },
                    { LocalizableString.minute , "minuutti" },
                    { LocalizableString.minutes , "minuuttia" },
                    { LocalizableString.second , "sekunti" },
                    { LocalizableString.seconds , "sekuntia" }
                }},
                {"nl", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% vereist de installatie van %ProductName%." },
                    { LocalizableString.maintext_install,
                        @"Om er zeker van te zijn dat bestanden niet in gebruik zijn tijdens de installatie, moet %ProductName% gesloten worden. Sla uw werk op en sluit de toepassing af om verder te gaan met de installatie."},
                    { LocalizableString.deferralpolicycount_install, @"U kunt de installatie uitstellen tot %DeferralCount% keer(s)." },
                    { LocalizableString.deferalpolicydate_install, @"U kunt de installatie uitstellen tot %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_install,
                        @"Als u geen actie onderneemt voordat de timer is verstreken, wordt de installatie voor %ProductName% uitgesteld."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName% zal automatisch sluiten wanneer de timer afloopt om de installatie te voltooien."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% vereist de de-installatie van %ProductName%." },
                    { LocalizableString.maintext_uninstall,
                        @"Om ervoor te zorgen dat de bestanden tijdens het ongedaan maken van de installatie niet in gebruik zijn, moet %ProductName% worden gesloten. Sla uw werk op en sluit de toepassing af om verder te gaan met de de-installatie."},
                    { LocalizableString.deferralpolicycount_uninstall, @"U kunt de de-installatie uitstellen tot %DeferralCount% keer(s)." },
                    { LocalizableString.deferalpolicydate_uninstall, @"U kunt de de-installatie uitstellen tot %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"Als u geen actie onderneemt voordat de timer is verlopen, wordt de installatie van %ProductName% uitgesteld."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% wordt automatisch gesloten wanneer de timer afloopt om de de-installatie te voltooien."},
                    { LocalizableString.header_update, @"%OrganizationName% heeft een update nodig voor %ProductName%." },
                    { LocalizableString.maintext_update,
                        @"Om ervoor te zorgen dat bestanden tijdens de update niet in gebruik zijn, moet %ProductName% worden gesloten. Sla uw werk op en sluit de toepassing af om verder te gaan met de update."},
                    { LocalizableString.deferralpolicycount_update, @"U kunt de update uitstellen tot %DeferralCount% keer(s)." },
                    { LocalizableString.deferalpolicydate_update, @"U kunt de update uitstellen tot %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_update,
                        @"Als er geen actie wordt ondernomen voordat de timer afloopt, wordt het bijwerken voor %ProductName% uitgesteld."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% wordt automatisch afgesloten wanneer de timer afloopt om de update te voltooien."},
                    { LocalizableString.allconflictingapps , "Alle conflicterende apps: " },
                    { LocalizableString.closeandinstall , "&Alles sluiten en installeren" },
                    { LocalizableString.closeanduninstall , "&Alles sluiten en de-installeren" },
                    { LocalizableString.closeandupdate , "&Alles sluiten en bijwerken" },
                    { LocalizableString.snoozeinstall , "&installatie snoozen" },
                    { LocalizableString.snoozeuninstall , "&De-installatie snoozen " },
                    { LocalizableString.snoozeupdate , "&Update snoozen" },
                    { LocalizableString.day , "dag" },
                    { LocalizableString.days , "dagen" },
                    { LocalizableString.hour , "uur" },
                    { LocalizableString.hours , "heures" },
                    { LocalizableString.minute , "minute" },
                    { LocalizableString.minutes , "minutes" },
                    { LocalizableString.second , "seconde" },
                    { LocalizableString.seconds , "secondes" }
                }},
                {"de", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% erfordert die Installation von %ProductName%." },
                    { LocalizableString.maintext_install,
                        @"Um sicherzustellen, dass die Dateien während der Installation nicht verwendet werden, muss %ProductName% geschlossen werden. Bitte speichern Sie Ihre Arbeit und schließen Sie die Anwendung, um mit der Installation fortzufahren."},
                    { LocalizableString.deferralpolicycount_install, @"Sie können die Installation um bis zu %DeferralCount% Zeit(en) verschieben." },
                    { LocalizableString.deferalpolicydate_install, @"Sie können die Installation bis zum %DeferralDate% verschieben." },
                    { LocalizableString.defaultactiondefer_install,
                        @"Wenn vor Ablauf des Timers nichts unternommen wird, wird die Installation für %ProductName%  verschoben."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName%  wird automatisch geschlossen, wenn der Timer abläuft, um die Installation abzuschließen."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% erfordert die Deinstallation von %ProductName%." },
                    { LocalizableString.maintext_uninstall,
                        @"Um sicherzustellen, dass die Dateien während der Deinstallation nicht verwendet werden, muss %ProductName% geschlossen werden. Bitte speichern Sie Ihre Arbeit und schließen Sie die Anwendung, um mit der Deinstallation fortzufahren."},
                    { LocalizableString.deferralpolicycount_uninstall, @"Sie können die Deinstallation um bis zu %DeferralCount% Zeit(en) verschieben." },
                    { LocalizableString.deferalpolicydate_uninstall, @"Sie können die Deinstallation bis zum %DeferralDate% aufschieben." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"Wenn vor Ablauf des Timers keine Maßnahmen ergriffen werden, wird die Deinstallation von %ProductName% verschoben."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% wird automatisch geschlossen, wenn der Timer abgelaufen ist, um die Deinstallation abzuschließen."},
                    { LocalizableString.header_update, @"%OrganizationName%  benötigt ein Update für %ProductName%." },
                    { LocalizableString.maintext_update,
                        @"Um sicherzustellen, dass die Dateien während der Aktualisierung nicht in Gebrauch sind, muss %ProductName% geschlossen werden. Bitte speichern Sie Ihre Arbeit und schließen Sie die Anwendung, um mit der Aktualisierung fortzufahren."},
                    { LocalizableString.deferralpolicycount_update, @"Sie können die Aktualisierung um bis zu %DeferralCount% Zeit(en) verschieben." },
                    { LocalizableString.deferalpolicydate_update, @"Sie können die Aktualisierung bis zum %DeferralDate% aufschieben." },
                    { LocalizableString.defaultactiondefer_update,
                        @"Wird vor Ablauf des Timers nichts unternommen, so wird die Aktualisierung für %ProductName% aufgeschoben."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% wird automatisch geschlossen, wenn der Timer abgelaufen ist, um die Aktualisierung abzuschließen."},
                    { LocalizableString.allconflictingapps , "Alle konkurrierenden Apps: " },
                    { LocalizableString.closeandinstall , "&Alles schließen und installieren" },
                    { LocalizableString.closeanduninstall , "&Alles schließen und deinstallieren" },
                    { LocalizableString.closeandupdate , "&Alle schließen und aktualisieren" },
                    { LocalizableString.snoozeinstall , "&Installation verschieben" },
                    { LocalizableString.snoozeuninstall , "&Deinstallation verschieben" },
                    { LocalizableString.snoozeupdate , "&Update verschieben" },
                    { LocalizableString.day , "tag" },
                    { LocalizableString.days , "tage" },
                    { LocalizableString.hour , "stunde" },
                    { LocalizableString.hours , "stunden" },
                    { LocalizableString.minute , "minute" },
                    { LocalizableString.minutes , "minuten" },
                    { LocalizableString.second , "sekunde" },
                    { LocalizableString.seconds , "sekunden" }
                }},
                {"nb", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% krever installasjon av %ProductName%." },
                    { LocalizableString.maintext_install,
                        @"For å sikre at filene ikke er i bruk under installasjonen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med installasjonen."},
                    { LocalizableString.deferralpolicycount_install, @"Du kan utsette installasjonen i opptil %DeferralCount% gang(er)." },
                    { LocalizableString.deferalpolicydate_install, @"Du kan utsette installasjonen til %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_install,
                        @"Hvis ingen handling gjøres før tidtakeren utløper, vil installasjonen for %ProductName% bli utsatt."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre installasjonen."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% krever avinstallering av %ProductName%." },
                    { LocalizableString.maintext_uninstall,
                        @"For å sikre at filene ikke er i bruk under avinstalleringen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med avinstalleringen."},
                    { LocalizableString.deferralpolicycount_uninstall, @"Du kan utsette avinstalleringen i opptil %DeferralCount% gang(er)." },
                    { LocalizableString.deferalpolicydate_uninstall, @"Du kan utsette avinstalleringen til %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"Hvis ingen handling gjøres før tidtakeren utløper, vil avinstalleringen for %ProductName% bli utsatt."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre avinstalleringen."},
                    { LocalizableString.header_update, @"%OrganizationName% krever en oppdatering for %ProductName%." },
                    { LocalizableString.maintext_update,
                        @"For å sikre at filene ikke er i bruk under oppdateringen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med oppdateringen."},
                    { LocalizableString.deferralpolicycount_update, @"Du kan utsette oppdateringen opptil %DeferralCount% gang(er)." },
                    { LocalizableString.deferalpolicydate_update, @"Du kan utsette oppdateringen til %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_update,
                        @"Hvis ingen handling gjøres før tidtakeren utløper, vil oppdateringen for %ProductName% bli utsatt."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre oppdateringen."},
                    { LocalizableString.allconflictingapps , "Alle apper som er i konflikt:" },
                    { LocalizableString.closeandinstall , "&Lukk alle og installer" },
                    { LocalizableString.closeanduninstall , "&Lukk alle og avinstaller" },
                    { LocalizableString.closeandupdate , "&Lukk alle og oppdater" },
                    { LocalizableString.snoozeinstall , "&Slumre Installasjon" },
                    { LocalizableString.snoozeuninstall , "&Slumre avinstallering" },
                    { LocalizableString.snoozeupdate , "&Utsett oppdatering" },
                    { LocalizableString.day , "dag" },
                    { LocalizableString.days , "dager" },
                    { LocalizableString.hour , "time" },
                    { LocalizableString.hours , "timer" },
                    { LocalizableString.minute , "minutt" },
                    { LocalizableString.minutes , "minutter" },
                    { LocalizableString.second , "sekund" },
                    { LocalizableString.seconds , "sekunder" }
                }},
                {"sv", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% kräver installationen av %ProductName%." },
                    { LocalizableString.maintext_install,
                        @"För att säkerställa att filer inte används under installationen måste %ProductName% stängas. Spara ditt arbete och stäng programmet för att fortsätta med installationen."},
                    { LocalizableString.deferralpolicycount_install, @"Du kan skjuta upp installationen i upp till %DeferralCount% gånger." },
                    { LocalizableString.deferalpolicydate_install, @"Du kan skjuta upp installationen till %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_install,
                        @"Om ingen åtgärd vidtas innan timern går ut kommer installationen för %ProductName% att skjutas upp."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName% stängs automatiskt när timern går ut för att slutföra installationen."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% kräver avinstallation av %ProductName%." },
                    { LocalizableString.maintext_uninstall,
                        @"För att säkerställa att filer inte används under avinstallationen måste %ProductName% stängas. Spara ditt arbete och stäng programmet för att fortsätta med avinstallationen."},
                    { LocalizableString.deferralpolicycount_uninstall, @"Du kan skjuta upp avinstallationen i upp till %DeferralCount% gånger." },
                    { LocalizableString.deferalpolicydate_uninstall, @"Du kan skjuta upp avinstallationen till %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"Om ingen åtgärd vidtas innan timern går ut kommer avinstallationen för %ProductName% att skjutas upp."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% stängs automatiskt när timern går ut för att slutföra avinstallationen."},
                    { LocalizableString.header_update, @"%OrganizationName% kräver en uppdatering för %ProductName%." },
                    { LocalizableString.maintext_update,
                        @"För att säkerställa att filer inte används under uppdateringen måste %ProductName% stängas. Spara ditt arbete och stäng programmet för att fortsätta med uppdateringen."},
                    { LocalizableString.deferralpolicycount_update, @"Du kan skjuta upp uppdateringen upp till %DeferralCount% gånger." },
                    { LocalizableString.deferalpolicydate_update, @"Du kan skjuta upp uppdateringen till %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_update,
                        @"Om ingen åtgärd vidtas innan timern löper ut kommer uppdateringen för %ProductName% att skjutas upp."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% stängs automatiskt när timern går ut för att slutföra uppdateringen."},
                    { LocalizableString.allconflictingapps , "Alla motstridiga appar:" },
                    { LocalizableString.closeandinstall , "&Stäng alla och installera" },
                    { LocalizableString.closeanduninstall , "&Stäng alla och avinstallera" },
                    { LocalizableString.closeandupdate , "&Stäng alla och uppdatera" },
                    { LocalizableString.snoozeinstall , "&Skjut upp installationen" },
                    { LocalizableString.snoozeuninstall , "&Skjut upp Avinstallera" },
                    { LocalizableString.snoozeupdate , "&Skjut upp uppdatering" },
                    { LocalizableString.day , "dag" },
                    { LocalizableString.days , "dager" },
                    { LocalizableString.hour , "timme" },
                    { LocalizableString.hours , "timmer" },
                    { LocalizableString.minute , "minut" },
                    { LocalizableString.minutes , "minuter" },
                    { LocalizableString.second , "andra" },
                    { LocalizableString.seconds , "sekunder" }
                }},
                {"da", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% kræver installation af %ProductName%." },
                    { LocalizableString.maintext_install,
                        @"For at sikre, at filerne ikke er i brug under installationen, skal %ProductName% lukkes. Gem dit arbejde, og luk programmet for at fortsætte installationen."},
                    { LocalizableString.deferralpolicycount_install, @"Du kan udskyde installationen i op til %DeferralCount% gang(e)." },
                    { LocalizableString.deferalpolicydate_install, @"Du kan udskyde installationen indtil %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_install,
                        @"Hvis der ikke foretages nogen handling, inden timeren udløber, vil installationen for %ProductName% blive udskudt."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName% lukkes automatisk, når timeren udløber for at afslutte installationen."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% kræver afinstallation af %ProductName%." },
                    { LocalizableString.maintext_uninstall,
                        @"For at sikre, at filerne ikke er i brug under afinstallationen, skal %ProductName% lukkes. Gem dit arbejde, og luk programmet for at fortsætte afinstallationen."},
                    { LocalizableString.deferralpolicycount_uninstall, @"Du kan udskyde afinstallationen i op til %DeferralCount% gang(e)." },
                    { LocalizableString.deferalpolicydate_uninstall, @"Du kan udskyde afinstallationen indtil %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"Hvis der ikke foretages nogen handling, inden timeren udløber, vil afinstallationen for %ProductName% blive udsat."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% lukkes automatisk, når timeren udløber, for at afslutte afinstallationen."},
                    { LocalizableString.header_update, @"%OrganizationName% kræver en opdatering for %ProductName%." },
                    { LocalizableString.maintext_update,
                        @"For at sikre, at filerne ikke er i brug under opdateringen, skal %ProductName% lukkes. Gem dit arbejde, og luk programmet for at fortsætte med opdateringen."},
                    { LocalizableString.deferralpolicycount_update, @"Du kan udskyde opdateringen op til %DeferralCount% gang(e)." },
                    { LocalizableString.deferalpolicydate_update, @"Du kan udskyde opdateringen indtil %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_update,
                        @"Hvis der ikke foretages nogen handling, inden timeren udløber, vil opdateringen for %ProductName% blive udskudt."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% lukkes automatisk, når timeren udløber for at afslutte opdateringen."},
                    { LocalizableString.allconflictingapps , " Alle modstridende apps: " },
                    { LocalizableString.closeandinstall , "&Luk alle og installer" },
                    { LocalizableString.closeanduninstall , "&Luk alle og afinstaller" },
                    { LocalizableString.closeandupdate , "&Luk alle og opdatering" },
                    { LocalizableString.snoozeinstall , "&Udsæt installationen" },
                    { LocalizableString.snoozeuninstall , "&Udsæt afinstallationen" },
                    { LocalizableString.snoozeupdate , "&Udsæt opdateringen" },
                    { LocalizableString.day , "dag" },
                    { LocalizableString.days , "dage" },
                    { LocalizableString.hour , "time" },
                    { LocalizableString.hours , "timer" },
                    { LocalizableString.minute , "minut" },
                    { LocalizableString.minutes , "minuter" },
                    { LocalizableString.second , "sekund" },
                    { LocalizableString.seconds , "sekunder" }
                }},
                {"cs", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% vyžaduje instalaci %ProductName%." },
                    { LocalizableString.maintext_install,
                        @"Aby se zajistilo, že soubory nebudou během instalace používány, je třeba %ProductName% zavřít. Uložte si svou práci a zavřete aplikaci, abyste mohli pokračovat v instalaci."},
                    { LocalizableString.deferralpolicycount_install, @"Instalaci můžete odložit až  %DeferralCount% krát." },
                    { LocalizableString.deferalpolicydate_install, @"Instalaci můžete odložit do %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_install,
                        @"Pokud před vypršením časovače neprovedete žádnou akci, instalace produktu %ProductName% bude odložena."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName% se po vypršení časovače automaticky zavře, aby se mohla dokončit instalace."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% vyžaduje odinstalaci %ProductName%." },
                    { LocalizableString.maintext_uninstall,
                        @"Aby se zajistilo, že soubory nebudou během odinstalace používány, je třeba %ProductName% zavřít. Uložte si svou práci a zavřete aplikaci, abyste mohli pokračovat v odinstalaci."},
                    { LocalizableString.deferralpolicycount_uninstall, @"Odinstalaci můžete odložit až  %DeferralCount% krát." },
                    { LocalizableString.deferalpolicydate_uninstall, @"Odinstalaci můžete odložit do %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"Pokud před vypršením časovače neprovedete žádnou akci, odinstalace %ProductName% bude odložena."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% se po vypršení časovače automaticky zavře, aby se mohla dokončit odinstalace."},
                    { LocalizableString.header_update, @"%OrganizationName% vyžaduje aktualizaci %ProductName%." },
                    { LocalizableString.maintext_update,
                        @"Aby se zajistilo, že soubory nebudou během aktualizace používány, je třeba %ProductName% zavřít. Uložte si svou práci a zavřete aplikaci, abyste mohli pokračovat v aktualizaci."},
                    { LocalizableString.deferralpolicycount_update, @"Aktualizaci můžete odložit až  %DeferralCount% krát." },
                    { LocalizableString.deferalpolicydate_update, @"Aktualizaci můžete odložit do %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_update,
                        @"Pokud před vypršením časovače neprovedete žádnou akci, aktualizace pro %ProductName% bude odložena."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% se po vypršení časovače automaticky zavře, aby se mohla dokončit aktualizace."},
                    { LocalizableString.allconflictingapps , "Zasažené aplikace" },
                    { LocalizableString.closeandinstall , "Zavřít vše a nainstalovat" },
                    { LocalizableString.closeanduninstall , "Zavřít vše a odinstalovat" },
                    { LocalizableString.closeandupdate , "Zavřít vše a aktualizovat" },
                    { LocalizableString.snoozeinstall , "Odložit instalaci" },
                    { LocalizableString.snoozeuninstall , "Odložit odinstalaci" },
                    { LocalizableString.snoozeupdate , "Odložit aktualizaci" },
                    { LocalizableString.day , "den" },
                    { LocalizableString.days , "dni" },
                    { LocalizableString.hour , "hodina" },
                    { LocalizableString.hours , "hodin" },
                    { LocalizableString.minute , "minuta" },
                    { LocalizableString.minutes , "minut" },
                    { LocalizableString.second , "vteřina" },
                    { LocalizableString.seconds , "vteřin" }
                }},
                {"no", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName% krever installasjon av %ProductName%." },
                    { LocalizableString.maintext_install,
                        @"For å sikre at filene ikke er i bruk under installasjonen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med installasjonen."},
                    { LocalizableString.deferralpolicycount_install, @"Du kan utsette installasjonen i opptil %DeferralCount% gang(er)." },
                    { LocalizableString.deferalpolicydate_install, @"Du kan utsette installasjonen til %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_install,
                        @"Hvis ingen handling gjøres før tidtakeren utløper, vil installasjonen for %ProductName% bli utsatt."},
                    { LocalizableString.defaultactionproceed_install,
                        @"%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre installasjonen."},
                    { LocalizableString.header_uninstall, @"%OrganizationName% krever avinstallering av %ProductName%." },
                    { LocalizableString.maintext_uninstall,
                        @"For å sikre at filene ikke er i bruk under avinstalleringen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med avinstalleringen."},
                    { LocalizableString.deferralpolicycount_uninstall, @"Du kan utsette avinstalleringen i opptil %DeferralCount% gang(er)." },
                    { LocalizableString.deferalpolicydate_uninstall, @"Du kan utsette avinstalleringen til %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"Hvis ingen handling gjøres før tidtakeren utløper, vil avinstalleringen for %ProductName% bli utsatt."},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre avinstalleringen."},
                    { LocalizableString.header_update, @"%OrganizationName% krever en oppdatering for %ProductName%." },
                    { LocalizableString.maintext_update,
                        @"For å sikre at filene ikke er i bruk under oppdateringen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med oppdateringen."},
                    { LocalizableString.deferralpolicycount_update, @"Du kan utsette oppdateringen opptil %DeferralCount% gang(er)." },
                    { LocalizableString.deferalpolicydate_update, @"Du kan utsette oppdateringen til %DeferralDate%." },
                    { LocalizableString.defaultactiondefer_update,
                        @"Hvis ingen handling gjøres før tidtakeren utløper, vil oppdateringen for %ProductName% bli utsatt."},
                    { LocalizableString.defaultactionproceed_update,
                        @"%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre oppdateringen."},
                    { LocalizableString.allconflictingapps , "Alle apper som er i konflikt:" },
                    { LocalizableString.closeandinstall , "&Lukk alle og installer" },
                    { LocalizableString.closeanduninstall , "&Lukk alle og avinstaller" },
                    { LocalizableString.closeandupdate , "&Lukk alle og oppdater" },
                    { LocalizableString.snoozeinstall , "&Slumre Installasjon" },
                    { LocalizableString.snoozeuninstall , "&Slumre avinstallering" },
                    { LocalizableString.snoozeupdate , "&Slumre oppdatering" },
                    { LocalizableString.day , "dag" },
                    { LocalizableString.days , "dage" },
                    { LocalizableString.hour , "time" },
                    { LocalizableString.hours , "timer" },
                    { LocalizableString.minute , "minut" },
                    { LocalizableString.minutes , "minuter" },
                    { LocalizableString.second , "sekund" },
                    { LocalizableString.seconds , "sekunder" }
                }},
                {"ja", new Dictionary<LocalizableString, string>
                {
                    { LocalizableString.header_install, @"%OrganizationName%は%ProductName%のインストールを必要としています。" },
                    { LocalizableString.maintext_install,
                        @"インストール中にファイルが使用されていないことを確認するために、%ProductName%を閉じる必要があります。作業を保存し、インストールを続行するためにアプリケーションを閉じてください。"},
                    { LocalizableString.deferralpolicycount_install, @"インストールを最大%DeferralCount%回まで延期できます" },
                    { LocalizableString.deferalpolicydate_install, @"%DeferralDate%までインストールを延期できます。" },
                    { LocalizableString.defaultactiondefer_install, @"タイマーが切れる前に何も操作しないと、%ProductName% のインストールは延期されます。" },
                    { LocalizableString.defaultactionproceed_install, @"%ProductName%は、タイマーが切れると自動的に閉じてインストールを完了します。" },
                    { LocalizableString.header_uninstall, @"%OrganizationName%は%ProductName%のアンインストールを要求しています。" },
                    { LocalizableString.maintext_uninstall,
                        @"アンインストール中にファイルが使用されていないことを確認するために、%ProductName%を閉じる必要があります。作業内容を保存し、アプリケーションを閉じてアンインストールを続行してください。"},
                    { LocalizableString.deferralpolicycount_uninstall, @"アンインストールを最大%DeferralCount%回まで延期できます。" },
                    { LocalizableString.deferalpolicydate_uninstall, @"%DeferralDate%までアンインストールを延期できます。" },
                    { LocalizableString.defaultactiondefer_uninstall,
                        @"タイマーが切れる前に何らかの操作が行われない場合、%ProductName%のアンインストールは延期されます。"},
                    { LocalizableString.defaultactionproceed_uninstall,
                        @"%ProductName%は、タイマーが切れると自動的に閉じてアンインストールを完了します。"},
                    { LocalizableString.header_update, @"%OrganizationName%は%ProductName%の更新を必要としています。" },
                    { LocalizableString.maintext_update,
                        @"更新中にファイルが使用されていないことを確認するために、%ProductName%を閉じる必要があります。作業を保存し、更新を進めるためにアプリケーションを閉じてください。"},
                    { LocalizableString.deferralpolicycount_update, @"更新は最大%DeferralCount%回まで延期できます。" },
                    { LocalizableString.deferalpolicydate_update, @"%DeferralDate%まで更新を延期できます。" },
                    { LocalizableString.defaultactiondefer_update, @"タイマーが切れる前に何も操作しないと、%ProductName% の更新は延期されます。" },
                    { LocalizableString.defaultactionproceed_update, @"%ProductName%は、タイマーが切れると自動的に閉じて更新を完了します。" },
                    { LocalizableString.allconflictingapps , "すべての競合アプリ" },
                    { LocalizableString.closeandinstall , "すべて閉じてインストールする" },
                    { LocalizableString.closeanduninstall , "すべて閉じてアンインストールする" },
                    { LocalizableString.closeandupdate , "すべて閉じて更新する" },
                    { LocalizableString.snoozeinstall , "インストールを遅らせる" },
                    { LocalizableString.snoozeuninstall , "アンインストールを遅らせる" },
                    { LocalizableString.snoozeupdate , "更新を遅らせる" },
                    { LocalizableString.day , "日" },
                    { LocalizableString.days , "日" },
                    { LocalizableString.hour , "時間" },
                    { LocalizableString.hours , "時間" },
                    { LocalizableString.minute , "分" },
                    { LocalizableString.minutes , "分" },
                    { LocalizableString.second , "秒" },
                    { LocalizableString.seconds , "秒" }
                }},
                {"xx", new Dictionary<LocalizableString, string>()}
            };
    }
}
