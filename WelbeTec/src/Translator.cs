/*
 * Supplies the prompt text for install, uninstall and update notices in several languages. The
 * text comes from one static in-memory table, keyed first by a two-letter language code and then
 * by a LocalizableString token. Translate is the single lookup path: the culture overloads reduce
 * to the language code, blank or unknown codes fall back to English, and a token that a language
 * lacks is served from the English table. IsLanguageSupported reports only whether a code is a key
 * of that table. ResetToDefault reads a LocalizedNotificationSettings object's own Culture and
 * overwrites that object's per-intent string groups through Translate. No call order is required,
 * because the table is built before any member runs.
 */
using System;
using System.Collections.Generic;
using static PelbeFen.Enums;
using TordeNia.Localization;

namespace WelbeTec
{
    /// <summary>
    /// The class has no state except the table, so no instance is created and no setup call is
    /// needed; the type initializer builds the table before the first member runs. Most of the
    /// public methods only read the table. ResetToDefault also writes into the settings object it
    /// is given, and that object is the only thing any method here changes.
    /// </summary>
    public static class Translator
    {
        #region Class Variables

        /// <summary>
        /// The outer key is a two-letter language code compared by the default string comparer,
        /// which is case-sensitive, so "fr" matches and "FR" does not. Each inner table maps tokens
        /// to finished phrases that still contain %OrganizationName%, %ProductName%,
        /// %DeferralCount% or %DeferralDate% placeholders, and nothing in this class replaces them.
        /// The readonly modifier fixes only the reference; the dictionaries are mutable, but no
        /// code here adds or removes entries, so concurrent reads see a stable table. The "en" key
        /// must stay, because Translate indexes it directly as its last fallback.
        /// </summary>
        private static readonly Dictionary<string, Dictionary<LocalizableString, string>> _languageDictionary =
            new Dictionary<string,Dictionary<LocalizableString,string>>
            {
                {
                    "en",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% requires the install of %ProductName%."},
                        {LocalizableString.InstallMainText, "To ensure files aren't in use during the install, %ProductName% needs to be closed. Please save your work and close the application to proceed with the install."},
                        {LocalizableString.InstallDefaultDefer, "You can postpone the install for up to %DeferralCount% time(s)."},
                        {LocalizableString.InstallDefaultDeferByDate, "You can postpone the install until %DeferralDate%."},
                        {LocalizableString.InstallDefaultAction, "If no action is taken before the timer expires the install for %ProductName% will be deferred."},
                        {LocalizableString.InstallDefaultClose, "%ProductName% will automatically close when the timer expires to complete the install."},

                        {LocalizableString.UninstallHeaderText, "%OrganizationName% requires the uninstall of %ProductName%."},
                        {LocalizableString.UninstallMainText, "To ensure files aren't in use during the uninstall, %ProductName% needs to be closed. Please save your work and close the application to proceed with the uninstall."},
                        {LocalizableString.UninstallDefaultDefer, "You can postpone the uninstall for up to %DeferralCount% time(s)."},
                        {LocalizableString.UninstallDefaultDeferByDate, "You can postpone the uninstall until %DeferralDate%."},
                        {LocalizableString.UninstallDefaultAction, "If no action is taken before the timer expires the uninstall for %ProductName% will be deferred."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% will automatically close when the timer expires to complete the uninstall."},

                        {LocalizableString.UpdateHeaderText, "%OrganizationName% requires an update for %ProductName%."},
                        {LocalizableString.UpdateMainText, "To ensure files aren't in use during the update, %ProductName% needs to be closed. Please save your work and close the application to proceed with the update."},
                        {LocalizableString.UpdateDefaultDefer, "You can postpone the update up to %DeferralCount% time(s)."},
                        {LocalizableString.UpdateDefaultDeferByDate, "You can postpone the update until %DeferralDate%."},
                        {LocalizableString.UpdateDefaultAction, "If no action is taken before the timer expires the update for %ProductName% will be deferred."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% will automatically close when the timer expires to complete the update."},

                        {LocalizableString.ConflictingAppsHeader, "All Conflicting Applications: "},

                        {LocalizableString.CloseAllAndInstallButton, "&Close All and Install"},
                        {LocalizableString.CloseAllAndUninstallButton, "&Close All and Uninstall"},
                        {LocalizableString.CloseAllAndUpdateButton, "&Close All and Update"},
                        {LocalizableString.InstallSnoozeButton, "&Snooze Install"},
                        {LocalizableString.UninstallSnoozeButton, "&Snooze Uninstall"},
                        {LocalizableString.UpdateSnoozeButton, "&Snooze Update"},

                        {LocalizableString.Day, "day"},
                        {LocalizableString.Days, "days"},
                        {LocalizableString.Hour, "hour"},
                        {LocalizableString.Hours, "hours"},
                        {LocalizableString.Minute, "minute"},
                        {LocalizableString.Minutes, "minutes"},
                        {LocalizableString.Second, "second"},
                        {LocalizableString.Seconds, "seconds"}
                    }
                },
                {
                    "fr",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% requiert l’installation de %ProductName%."},
                        {LocalizableString.InstallMainText, "Pour s'assurer que les fichiers ne sont pas utilisés pendant l'installation, %ProductName% doit être fermé. Veuillez enregistrer votre travail et fermer l'application pour procéder à l'installation."},
                        {LocalizableString.InstallDefaultDefer, "Vous pouvez reporter l'installation jusqu'à %DeferralCount% fois."},
                        {LocalizableString.InstallDefaultDeferByDate, "Vous pouvez reporter l'installation jusqu'au %DeferralDate%."},
                        {LocalizableString.InstallDefaultAction, "Si aucune action n'est entreprise avant l'expiration du délai, l'installation de %ProductName% sera différée."},
                        {LocalizableString.InstallDefaultClose, "%ProductName% se fermera automatiquement à l'expiration du délai pour terminer l'installation."},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName% requiert la désinstallation de %ProductName%."},
                        {LocalizableString.UninstallMainText, "Pour s'assurer que les fichiers ne sont pas utilisés pendant la désinstallation, %ProductName% doit être fermé. Veuillez enregistrer votre travail et fermer l'application pour procéder à la désinstallation"},
                        {LocalizableString.UninstallDefaultDefer, "Vous pouvez différer la désinstallation jusqu'à %DeferralCount% fois."},
                        {LocalizableString.UninstallDefaultDeferByDate, "Vous pouvez reporter la désinstallation jusqu'au %DeferralDate%."},
                        {LocalizableString.UninstallDefaultAction, "Si aucune action n'est entreprise avant l'expiration du délai, la désinstallation de %ProductName% sera différée."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% se fermera automatiquement à l'expiration du délai pour terminer la désinstallation."},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName% requiert une mise à jour pour %ProductName%."},
                        {LocalizableString.UpdateMainText, "Pour s'assurer que les fichiers ne sont pas utilisés pendant la mise à jour, %ProductName% doit être fermé. Veuillez enregistrer votre travail et fermer l'application pour procéder à la mise à jour."},
                        {LocalizableString.UpdateDefaultDefer, "Vous pouvez reporter la mise à jour jusqu'à %DeferralCount% fois."},
                        {LocalizableString.UpdateDefaultDeferByDate, "Vous pouvez reporter la mise à jour jusqu'au %DeferralDate%."},
                        {LocalizableString.UpdateDefaultAction, "Si aucune action n'est entreprise avant l'expiration du délai, la mise à jour de %ProductName% sera différée."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% se fermera automatiquement lorsque le délai expirera pour terminer la mise à jour."},
                        {LocalizableString.ConflictingAppsHeader, "Applications en conflit: "},
                        {LocalizableString.CloseAllAndInstallButton, "&Fermer tout et installer"},
                        {LocalizableString.CloseAllAndUninstallButton, "&Fermer tout et désinstaller"},
                        {LocalizableString.CloseAllAndUpdateButton, "&Fermer et mettre à jour"},
                        {LocalizableString.InstallSnoozeButton, "&Différer l’installation"},
                        {LocalizableString.UninstallSnoozeButton, "&Différer la désinstallation"},
                        {LocalizableString.UpdateSnoozeButton, "&Différer la mise à jour"},
                        {LocalizableString.Day, "jour"},
                        {LocalizableString.Days, "jours"},
                        {LocalizableString.Hour, "heure"},
                        {LocalizableString.Hours, "heures"},
                        {LocalizableString.Minute, "minute"},
                        {LocalizableString.Minutes, "minutes"},
                        {LocalizableString.Second, "seconde"},
                        {LocalizableString.Seconds, "secondes"}
                    }
                },
                {
                    "fi",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% vaatii tuotteen %ProductName% asennuksen."},
                        {LocalizableString.InstallMainText, "Jotta voidaan varmistaa, ettei tiedostoja ole käytössä asennuksen aikana, %ProductName% on suljettava. Tallenna työsi ja sulje sovellus jatkaaksesi asennusta."},
                        {LocalizableString.InstallDefaultDefer, "Voit lykätä asennusta enintään %DeferralCount% kerran/kertaa."},
                        {LocalizableString.InstallDefaultDeferByDate, "Voit lykätä asennusta %DeferralDate% saakka."},
                        {LocalizableString.InstallDefaultAction, "Jos toimiin ei ryhdytä ennen kuin aika päättyy, tuotteen %ProductName% asennus lykätään."},
                        {LocalizableString.InstallDefaultClose, "%ProductName% sulkeutuu automaattisesti ajan päättyessä asennuksen viimeistelemiseksi."},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName% vaatii tuotteen %ProductName% asennuksen poistamisen."},
                        {LocalizableString.UninstallMainText, "Jotta voidaan varmistaa, ettei tiedostoja ole käytössä asennuksen poistamisen aikana, %ProductName% on suljettava. Tallenna työsi ja sulje sovellus jatkaaksesi asennuksen poistoa."},
                        {LocalizableString.UninstallDefaultDefer, "Voit lykätä asennuksen poistoa enintään %DeferralCount% kerran/kertaa."},
                        {LocalizableString.UninstallDefaultDeferByDate, "Voit lykätä asennuksen poistoa %DeferralDate% saakka."},
                        {LocalizableString.UninstallDefaultAction, "Jos toimiin ei ryhdytä ennen kuin aika päättyy, tuotteen %ProductName% asennuksen poisto lykätään."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% sulkeutuu automaattisesti ajan päättyessä asennuksen poistamisen viimeistelemiseksi."},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName% vaatii tuotteen %ProductName% päivityksen."},
                        {LocalizableString.UpdateMainText, "Jotta voidaan varmistaa, ettei tiedostoja ole käytössä päivityksen aikana, %ProductName% on suljettava. Tallenna työsi ja sulje sovellus jatkaaksesi päivitystä."},
                        {LocalizableString.UpdateDefaultDefer, "Voit lykätä päivitystä enintään %DeferralCount% kerran/kertaa."},
                        {LocalizableString.UpdateDefaultDeferByDate, "Voit lykätä päivitystä %DeferralDate% saakka."},
                        {LocalizableString.UpdateDefaultAction, "Jos toimiin ei ryhdytä ennen kuin aika päättyy, tuotteen %ProductName% päivitys lykätään."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% sulkeutuu automaattisesti ajan päättyessä päivityksen viimeistelemiseksi."},
                        {LocalizableString.ConflictingAppsHeader, "Kaikki ristiriidassa olevat sovellukset"},
                        {LocalizableString.CloseAllAndInstallButton, "Sulje kaikki ja asenna"},
                        {LocalizableString.CloseAllAndUninstallButton, "Sulje kaikki ja poista asennus"},
                        {LocalizableString.CloseAllAndUpdateButton, "Sulje kaikki ja päivitä"},
                        {LocalizableString.InstallSnoozeButton, "Torkuta asennus"},
                        {LocalizableString.UninstallSnoozeButton, "Torkuta asennuksen poisto"},
                        {LocalizableString.UpdateSnoozeButton, "Torkuta päivitys"},
                        {LocalizableString.Day, "päivä"},
                        {LocalizableString.Days, "päivää"},
                        {LocalizableString.Hour, "tunti"},
                        {LocalizableString.Hours, "tuntia"},
                        {LocalizableString.Minute, "minuutti"},
                        {LocalizableString.Minutes, "minuuttia"},
                        {LocalizableString.Second, "sekunti"},
                        {LocalizableString.Seconds, "sekuntia"}
                    }
                },
                {
                    "nl",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% vereist de installatie van %ProductName%."},
                        {LocalizableString.InstallMainText, "Om er zeker van te zijn dat bestanden niet in gebruik zijn tijdens de installatie, moet %ProductName% gesloten worden. Sla uw werk op en sluit de toepassing af om verder te gaan met de installatie."},
                        {LocalizableString.InstallDefaultDefer, "U kunt de installatie uitstellen tot %DeferralCount% keer(s)."},
                        {LocalizableString.InstallDefaultDeferByDate, "U kunt de installatie uitstellen tot %DeferralDate%."},
                        {LocalizableString.InstallDefaultAction, "Als u geen actie onderneemt voordat de timer is verstreken, wordt de installatie voor %ProductName% uitgesteld."},
                        {LocalizableString.InstallDefaultClose, "%ProductName% zal automatisch sluiten wanneer de timer afloopt om de installatie te voltooien."},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName% vereist de de-installatie van %ProductName%."},
                        {LocalizableString.UninstallMainText, "Om ervoor te zorgen dat de bestanden tijdens het ongedaan maken van de installatie niet in gebruik zijn, moet %ProductName% worden gesloten. Sla uw werk op en sluit de toepassing af om verder te gaan met de de-installatie."},
                        {LocalizableString.UninstallDefaultDefer, "U kunt de de-installatie uitstellen tot %DeferralCount% keer(s)."},
                        {LocalizableString.UninstallDefaultDeferByDate, "U kunt de de-installatie uitstellen tot %DeferralDate%."},
                        {LocalizableString.UninstallDefaultAction, "Als u geen actie onderneemt voordat de timer is verlopen, wordt de installatie van %ProductName% uitgesteld."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% wordt automatisch gesloten wanneer de timer afloopt om de de-installatie te voltooien."},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName% heeft een update nodig voor %ProductName%."},
                        {LocalizableString.UpdateMainText, "Om ervoor te zorgen dat bestanden tijdens de update niet in gebruik zijn, moet %ProductName% worden gesloten. Sla uw werk op en sluit de toepassing af om verder te gaan met de update."},
                        {LocalizableString.UpdateDefaultDefer, "U kunt de update uitstellen tot %DeferralCount% keer(s)."},
                        {LocalizableString.UpdateDefaultDeferByDate, "U kunt de update uitstellen tot %DeferralDate%."},
                        {LocalizableString.UpdateDefaultAction, "Als er geen actie wordt ondernomen voordat de timer afloopt, wordt het bijwerken voor %ProductName% uitgesteld."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% wordt automatisch afgesloten wanneer de timer afloopt om de update te voltooien."},
                        {LocalizableString.ConflictingAppsHeader, "Alle conflicterende apps: "},
                        {LocalizableString.CloseAllAndInstallButton, "&Alles sluiten en installeren"},
                        {LocalizableString.CloseAllAndUninstallButton, "&Alles sluiten en de-installeren"},
                        {LocalizableString.CloseAllAndUpdateButton, "&Alles sluiten en bijwerken"},
                        {LocalizableString.InstallSnoozeButton, "&installatie snoozen"},
                        {LocalizableString.UninstallSnoozeButton, "&De-installatie snoozen "},
                        {LocalizableString.UpdateSnoozeButton, "&Update snoozen"},
                        {LocalizableString.Day, "dag"},
                        {LocalizableString.Days, "dagen"},
                        {LocalizableString.Hour, "uur"},
                        {LocalizableString.Hours, "heures"},
                        {LocalizableString.Minute, "minute"},
                        {LocalizableString.Minutes, "minutes"},
                        {LocalizableString.Second, "seconde"},
                        {LocalizableString.Seconds, "secondes"}
                    }
                },
                {
                    "de",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% erfordert die Installation von %ProductName%."},
                        {LocalizableString.InstallMainText, "Um sicherzustellen, dass die Dateien während der Installation nicht verwendet werden, muss %ProductName% geschlossen werden. Bitte speichern Sie Ihre Arbeit und schließen Sie die Anwendung, um mit der Installation fortzufahren."},
                        {LocalizableString.InstallDefaultDefer, "Sie können die Installation um bis zu %DeferralCount% Zeit(en) verschieben."},
                        {LocalizableString.InstallDefaultDeferByDate, "Sie können die Installation bis zum %DeferralDate% verschieben."},
                        {LocalizableString.InstallDefaultAction, "Wenn vor Ablauf des Timers nichts unternommen wird, wird die Installation für %ProductName%  verschoben."},
                        {LocalizableString.InstallDefaultClose, "%ProductName%  wird automatisch geschlossen, wenn der Timer abläuft, um die Installation abzuschließen."},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName% erfordert die Deinstallation von %ProductName%."},
                        {LocalizableString.UninstallMainText, "Um sicherzustellen, dass die Dateien während der Deinstallation nicht verwendet werden, muss %ProductName% geschlossen werden. Bitte speichern Sie Ihre Arbeit und schließen Sie die Anwendung, um mit der Deinstallation fortzufahren."},
                        {LocalizableString.UninstallDefaultDefer, "Sie können die Deinstallation um bis zu %DeferralCount% Zeit(en) verschieben."},
                        {LocalizableString.UninstallDefaultDeferByDate, "Sie können die Deinstallation bis zum %DeferralDate% aufschieben."},
                        {LocalizableString.UninstallDefaultAction, "Wenn vor Ablauf des Timers keine Maßnahmen ergriffen werden, wird die Deinstallation von %ProductName% verschoben."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% wird automatisch geschlossen, wenn der Timer abgelaufen ist, um die Deinstallation abzuschließen."},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName%  benötigt ein Update für %ProductName%."},
                        {LocalizableString.UpdateMainText, "Um sicherzustellen, dass die Dateien während der Aktualisierung nicht in Gebrauch sind, muss %ProductName% geschlossen werden. Bitte speichern Sie Ihre Arbeit und schließen Sie die Anwendung, um mit der Aktualisierung fortzufahren."},
                        {LocalizableString.UpdateDefaultDefer, "Sie können die Aktualisierung um bis zu %DeferralCount% Zeit(en) verschieben."},
                        {LocalizableString.UpdateDefaultDeferByDate, "Sie können die Aktualisierung bis zum %DeferralDate% aufschieben."},
                        {LocalizableString.UpdateDefaultAction, "Wird vor Ablauf des Timers nichts unternommen, so wird die Aktualisierung für %ProductName% aufgeschoben."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% wird automatisch geschlossen, wenn der Timer abgelaufen ist, um die Aktualisierung abzuschließen."},
                        {LocalizableString.ConflictingAppsHeader, "Alle konkurrierenden Apps: "},
                        {LocalizableString.CloseAllAndInstallButton, "&Alles schließen und installieren"},
                        {LocalizableString.CloseAllAndUninstallButton, "&Alles schließen und deinstallieren"},
                        {LocalizableString.CloseAllAndUpdateButton, "&Alle schließen und aktualisieren"},
                        {LocalizableString.InstallSnoozeButton, "&Installation verschieben"},
                        {LocalizableString.UninstallSnoozeButton, "&Deinstallation verschieben"},
                        {LocalizableString.UpdateSnoozeButton, "&Update verschieben"},
                        {LocalizableString.Day, "tag"},
                        {LocalizableString.Days, "tage"},
                        {LocalizableString.Hour, "stunde"},
                        {LocalizableString.Hours, "stunden"},
                        {LocalizableString.Minute, "minute"},
                        {LocalizableString.Minutes, "minuten"},
                        {LocalizableString.Second, "sekunde"},
                        {LocalizableString.Seconds, "sekunden"}
                    }
                },
                {
                    "nb",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% krever installasjon av %ProductName%."},
                        {LocalizableString.InstallMainText, "For å sikre at filene ikke er i bruk under installasjonen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med installasjonen."},
                        {LocalizableString.InstallDefaultDefer, "Du kan utsette installasjonen i opptil %DeferralCount% gang(er)."},
                        {LocalizableString.InstallDefaultDeferByDate, "Du kan utsette installasjonen til %DeferralDate%."},
                        {LocalizableString.InstallDefaultAction, "Hvis ingen handling gjøres før tidtakeren utløper, vil installasjonen for %ProductName% bli utsatt."},
                        {LocalizableString.InstallDefaultClose, "%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre installasjonen."},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName% krever avinstallering av %ProductName%."},
                        {LocalizableString.UninstallMainText, "For å sikre at filene ikke er i bruk under avinstalleringen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med avinstalleringen."},
                        {LocalizableString.UninstallDefaultDefer, "Du kan utsette avinstalleringen i opptil %DeferralCount% gang(er)."},
                        {LocalizableString.UninstallDefaultDeferByDate, "Du kan utsette avinstalleringen til %DeferralDate%."},
                        {LocalizableString.UninstallDefaultAction, "Hvis ingen handling gjøres før tidtakeren utløper, vil avinstalleringen for %ProductName% bli utsatt."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre avinstalleringen."},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName% krever en oppdatering for %ProductName%."},
                        {LocalizableString.UpdateMainText, "For å sikre at filene ikke er i bruk under oppdateringen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med oppdateringen."},
                        {LocalizableString.UpdateDefaultDefer, "Du kan utsette oppdateringen opptil %DeferralCount% gang(er)."},
                        {LocalizableString.UpdateDefaultDeferByDate, "Du kan utsette oppdateringen til %DeferralDate%."},
                        {LocalizableString.UpdateDefaultAction, "Hvis ingen handling gjøres før tidtakeren utløper, vil oppdateringen for %ProductName% bli utsatt."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre oppdateringen."},
                        {LocalizableString.ConflictingAppsHeader, "Alle apper som er i konflikt:"},
                        {LocalizableString.CloseAllAndInstallButton, "&Lukk alle og installer"},
                        {LocalizableString.CloseAllAndUninstallButton, "&Lukk alle og avinstaller"},
                        {LocalizableString.CloseAllAndUpdateButton, "&Lukk alle og oppdater"},
                        {LocalizableString.InstallSnoozeButton, "&Slumre Installasjon"},
                        {LocalizableString.UninstallSnoozeButton, "&Slumre avinstallering"},
                        {LocalizableString.UpdateSnoozeButton, "&Utsett oppdatering"},
                        {LocalizableString.Day, "dag"},
                        {LocalizableString.Days, "dager"},
                        {LocalizableString.Hour, "time"},
                        {LocalizableString.Hours, "timer"},
                        {LocalizableString.Minute, "minutt"},
                        {LocalizableString.Minutes, "minutter"},
                        {LocalizableString.Second, "sekund"},
                        {LocalizableString.Seconds, "sekunder"}
                    }
                },
                {
                    "sv",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% kräver installationen av %ProductName%."},
                        {LocalizableString.InstallMainText, "För att säkerställa att filer inte används under installationen måste %ProductName% stängas. Spara ditt arbete och stäng programmet för att fortsätta med installationen."},
                        {LocalizableString.InstallDefaultDefer, "Du kan skjuta upp installationen i upp till %DeferralCount% gånger."},
                        {LocalizableString.InstallDefaultDeferByDate, "Du kan skjuta upp installationen till %DeferralDate%."},
                        {LocalizableString.InstallDefaultAction, "Om ingen åtgärd vidtas innan timern går ut kommer installationen för %ProductName% att skjutas upp."},
                        {LocalizableString.InstallDefaultClose, "%ProductName% stängs automatiskt när timern går ut för att slutföra installationen."},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName% kräver avinstallation av %ProductName%."},
                        {LocalizableString.UninstallMainText, "För att säkerställa att filer inte används under avinstallationen måste %ProductName% stängas. Spara ditt arbete och stäng programmet för att fortsätta med avinstallationen."},
                        {LocalizableString.UninstallDefaultDefer, "Du kan skjuta upp avinstallationen i upp till %DeferralCount% gånger."},
                        {LocalizableString.UninstallDefaultDeferByDate, "Du kan skjuta upp avinstallationen till %DeferralDate%."},
                        {LocalizableString.UninstallDefaultAction, "Om ingen åtgärd vidtas innan timern går ut kommer avinstallationen för %ProductName% att skjutas upp."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% stängs automatiskt när timern går ut för att slutföra avinstallationen."},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName% kräver en uppdatering för %ProductName%."},
                        {LocalizableString.UpdateMainText, "För att säkerställa att filer inte används under uppdateringen måste %ProductName% stängas. Spara ditt arbete och stäng programmet för att fortsätta med uppdateringen."},
                        {LocalizableString.UpdateDefaultDefer, "Du kan skjuta upp uppdateringen upp till %DeferralCount% gånger."},
                        {LocalizableString.UpdateDefaultDeferByDate, "Du kan skjuta upp uppdateringen till %DeferralDate%."},
                        {LocalizableString.UpdateDefaultAction, "Om ingen åtgärd vidtas innan timern löper ut kommer uppdateringen för %ProductName% att skjutas upp."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% stängs automatiskt när timern går ut för att slutföra uppdateringen."},
                        {LocalizableString.ConflictingAppsHeader, "Alla motstridiga appar:"},
                        {LocalizableString.CloseAllAndInstallButton, "&Stäng alla och installera"},
                        {LocalizableString.CloseAllAndUninstallButton, "&Stäng alla och avinstallera"},
                        {LocalizableString.CloseAllAndUpdateButton, "&Stäng alla och uppdatera"},
                        {LocalizableString.InstallSnoozeButton, "&Skjut upp installationen"},
                        {LocalizableString.UninstallSnoozeButton, "&Skjut upp Avinstallera"},
                        {LocalizableString.UpdateSnoozeButton, "&Skjut upp uppdatering"},
                        {LocalizableString.Day, "dag"},
                        {LocalizableString.Days, "dager"},
                        {LocalizableString.Hour, "timme"},
                        {LocalizableString.Hours, "timmer"},
                        {LocalizableString.Minute, "minut"},
                        {LocalizableString.Minutes, "minuter"},
                        {LocalizableString.Second, "andra"},
                        {LocalizableString.Seconds, "sekunder"}
                    }
                },
                {
                    "da",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% kræver installation af %ProductName%."},
                        {LocalizableString.InstallMainText, "For at sikre, at filerne ikke er i brug under installationen, skal %ProductName% lukkes. Gem dit arbejde, og luk programmet for at fortsætte installationen."},
                        {LocalizableString.InstallDefaultDefer, "Du kan udskyde installationen i op til %DeferralCount% gang(e)."},
                        {LocalizableString.InstallDefaultDeferByDate, "Du kan udskyde installationen indtil %DeferralDate%."},
                        {LocalizableString.InstallDefaultAction, "Hvis der ikke foretages nogen handling, inden timeren udløber, vil installationen for %ProductName% blive udskudt."},
                        {LocalizableString.InstallDefaultClose, "%ProductName% lukkes automatisk, når timeren udløber for at afslutte installationen."},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName% kræver afinstallation af %ProductName%."},
                        {LocalizableString.UninstallMainText, "For at sikre, at filerne ikke er i brug under afinstallationen, skal %ProductName% lukkes. Gem dit arbejde, og luk programmet for at fortsætte afinstallationen."},
                        {LocalizableString.UninstallDefaultDefer, "Du kan udskyde afinstallationen i op til %DeferralCount% gang(e)."},
                        {LocalizableString.UninstallDefaultDeferByDate, "Du kan udskyde afinstallationen indtil %DeferralDate%."},
                        {LocalizableString.UninstallDefaultAction, "Hvis der ikke foretages nogen handling, inden timeren udløber, vil afinstallationen for %ProductName% blive udsat."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% lukkes automatisk, når timeren udløber, for at afslutte afinstallationen."},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName% kræver en opdatering for %ProductName%."},
                        {LocalizableString.UpdateMainText, "For at sikre, at filerne ikke er i brug under opdateringen, skal %ProductName% lukkes. Gem dit arbejde, og luk programmet for at fortsætte med opdateringen."},
                        {LocalizableString.UpdateDefaultDefer, "Du kan udskyde opdateringen op til %DeferralCount% gang(e)."},
                        {LocalizableString.UpdateDefaultDeferByDate, "Du kan udskyde opdateringen indtil %DeferralDate%."},
                        {LocalizableString.UpdateDefaultAction, "Hvis der ikke foretages nogen handling, inden timeren udløber, vil opdateringen for %ProductName% blive udskudt."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% lukkes automatisk, når timeren udløber for at afslutte opdateringen."},
                        {LocalizableString.ConflictingAppsHeader, " Alle modstridende apps: "},
                        {LocalizableString.CloseAllAndInstallButton, "&Luk alle og installer"},
                        {LocalizableString.CloseAllAndUninstallButton, "&Luk alle og afinstaller"},
                        {LocalizableString.CloseAllAndUpdateButton, "&Luk alle og opdatering"},
                        {LocalizableString.InstallSnoozeButton, "&Udsæt installationen"},
                        {LocalizableString.UninstallSnoozeButton, "&Udsæt afinstallationen"},
                        {LocalizableString.UpdateSnoozeButton, "&Udsæt opdateringen"},
                        {LocalizableString.Day, "dag"},
                        {LocalizableString.Days, "dage"},
                        {LocalizableString.Hour, "time"},
                        {LocalizableString.Hours, "timer"},
                        {LocalizableString.Minute, "minut"},
                        {LocalizableString.Minutes, "minuter"},
                        {LocalizableString.Second, "sekund"},
                        {LocalizableString.Seconds, "sekunder"}
                    }
                },
                {
                    "cs",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% vyžaduje instalaci %ProductName%."},
                        {LocalizableString.InstallMainText, "Aby se zajistilo, že soubory nebudou během instalace používány, je třeba %ProductName% zavřít. Uložte si svou práci a zavřete aplikaci, abyste mohli pokračovat v instalaci."},
                        {LocalizableString.InstallDefaultDefer, "Instalaci můžete odložit až  %DeferralCount% krát."},
                        {LocalizableString.InstallDefaultDeferByDate, "Instalaci můžete odložit do %DeferralDate%."},
                        {LocalizableString.InstallDefaultAction, "Pokud před vypršením časovače neprovedete žádnou akci, instalace produktu %ProductName% bude odložena."},
                        {LocalizableString.InstallDefaultClose, "%ProductName% se po vypršení časovače automaticky zavře, aby se mohla dokončit instalace."},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName% vyžaduje odinstalaci %ProductName%."},
                        {LocalizableString.UninstallMainText, "Aby se zajistilo, že soubory nebudou během odinstalace používány, je třeba %ProductName% zavřít. Uložte si svou práci a zavřete aplikaci, abyste mohli pokračovat v odinstalaci."},
                        {LocalizableString.UninstallDefaultDefer, "Odinstalaci můžete odložit až  %DeferralCount% krát."},
                        {LocalizableString.UninstallDefaultDeferByDate, "Odinstalaci můžete odložit do %DeferralDate%."},
                        {LocalizableString.UninstallDefaultAction, "Pokud před vypršením časovače neprovedete žádnou akci, odinstalace %ProductName% bude odložena."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% se po vypršení časovače automaticky zavře, aby se mohla dokončit odinstalace."},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName% vyžaduje aktualizaci %ProductName%."},
                        {LocalizableString.UpdateMainText, "Aby se zajistilo, že soubory nebudou během aktualizace používány, je třeba %ProductName% zavřít. Uložte si svou práci a zavřete aplikaci, abyste mohli pokračovat v aktualizaci."},
                        {LocalizableString.UpdateDefaultDefer, "Aktualizaci můžete odložit až  %DeferralCount% krát."},
                        {LocalizableString.UpdateDefaultDeferByDate, "Aktualizaci můžete odložit do %DeferralDate%."},
                        {LocalizableString.UpdateDefaultAction, "Pokud před vypršením časovače neprovedete žádnou akci, aktualizace pro %ProductName% bude odložena."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% se po vypršení časovače automaticky zavře, aby se mohla dokončit aktualizace."},
                        {LocalizableString.ConflictingAppsHeader, "Zasažené aplikace"},
                        {LocalizableString.CloseAllAndInstallButton, "Zavřít vše a nainstalovat"},
                        {LocalizableString.CloseAllAndUninstallButton, "Zavřít vše a odinstalovat"},
                        {LocalizableString.CloseAllAndUpdateButton, "Zavřít vše a aktualizovat"},
                        {LocalizableString.InstallSnoozeButton, "Odložit instalaci"},
                        {LocalizableString.UninstallSnoozeButton, "Odložit odinstalaci"},
                        {LocalizableString.UpdateSnoozeButton, "Odložit aktualizaci"},
                        {LocalizableString.Day, "den"},
                        {LocalizableString.Days, "dni"},
                        {LocalizableString.Hour, "hodina"},
                        {LocalizableString.Hours, "hodin"},
                        {LocalizableString.Minute, "minuta"},
                        {LocalizableString.Minutes, "minut"},
                        {LocalizableString.Second, "vteřina"},
                        {LocalizableString.Seconds, "vteřin"}
                    }
                },
                {
                    "no",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName% krever installasjon av %ProductName%."},
                        {LocalizableString.InstallMainText, "For å sikre at filene ikke er i bruk under installasjonen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med installasjonen."},
                        {LocalizableString.InstallDefaultDefer, "Du kan utsette installasjonen i opptil %DeferralCount% gang(er)."},
                        {LocalizableString.InstallDefaultDeferByDate, "Du kan utsette installasjonen til %DeferralDate%."},
                        {LocalizableString.InstallDefaultAction, "Hvis ingen handling gjøres før tidtakeren utløper, vil installasjonen for %ProductName% bli utsatt."},
                        {LocalizableString.InstallDefaultClose, "%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre installasjonen."},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName% krever avinstallering av %ProductName%."},
                        {LocalizableString.UninstallMainText, "For å sikre at filene ikke er i bruk under avinstalleringen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med avinstalleringen."},
                        {LocalizableString.UninstallDefaultDefer, "Du kan utsette avinstalleringen i opptil %DeferralCount% gang(er)."},
                        {LocalizableString.UninstallDefaultDeferByDate, "Du kan utsette avinstalleringen til %DeferralDate%."},
                        {LocalizableString.UninstallDefaultAction, "Hvis ingen handling gjøres før tidtakeren utløper, vil avinstalleringen for %ProductName% bli utsatt."},
                        {LocalizableString.UninstallDefaultClose, "%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre avinstalleringen."},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName% krever en oppdatering for %ProductName%."},
                        {LocalizableString.UpdateMainText, "For å sikre at filene ikke er i bruk under oppdateringen, må %ProductName% lukkes. Lagre arbeidet ditt og lukk programmet for å fortsette med oppdateringen."},
                        {LocalizableString.UpdateDefaultDefer, "Du kan utsette oppdateringen opptil %DeferralCount% gang(er)."},
                        {LocalizableString.UpdateDefaultDeferByDate, "Du kan utsette oppdateringen til %DeferralDate%."},
                        {LocalizableString.UpdateDefaultAction, "Hvis ingen handling gjøres før tidtakeren utløper, vil oppdateringen for %ProductName% bli utsatt."},
                        {LocalizableString.UpdateDefaultClose, "%ProductName% lukkes automatisk når tidtakeren utløper for å fullføre oppdateringen."},
                        {LocalizableString.ConflictingAppsHeader, "Alle apper som er i konflikt:"},
                        {LocalizableString.CloseAllAndInstallButton, "&Lukk alle og installer"},
                        {LocalizableString.CloseAllAndUninstallButton, "&Lukk alle og avinstaller"},
                        {LocalizableString.CloseAllAndUpdateButton, "&Lukk alle og oppdater"},
                        {LocalizableString.InstallSnoozeButton, "&Slumre Installasjon"},
                        {LocalizableString.UninstallSnoozeButton, "&Slumre avinstallering"},
                        {LocalizableString.UpdateSnoozeButton, "&Slumre oppdatering"},
                        {LocalizableString.Day, "dag"},
                        {LocalizableString.Days, "dage"},
                        {LocalizableString.Hour, "time"},
                        {LocalizableString.Hours, "timer"},
                        {LocalizableString.Minute, "minut"},
                        {LocalizableString.Minutes, "minuter"},
                        {LocalizableString.Second, "sekund"},
                        {LocalizableString.Seconds, "sekunder"}
                    }
                },
                {
                    "ja",
                    new Dictionary<LocalizableString, string>
                    {
                        {LocalizableString.InstallHeaderText, "%OrganizationName%は%ProductName%のインストールを必要としています。"},
                        {LocalizableString.InstallMainText, "インストール中にファイルが使用されていないことを確認するために、%ProductName%を閉じる必要があります。作業を保存し、インストールを続行するためにアプリケーションを閉じてください。"},
                        {LocalizableString.InstallDefaultDefer, "インストールを最大%DeferralCount%回まで延期できます"},
                        {LocalizableString.InstallDefaultDeferByDate, "%DeferralDate%までインストールを延期できます。"},
                        {LocalizableString.InstallDefaultAction, "タイマーが切れる前に何も操作しないと、%ProductName% のインストールは延期されます。"},
                        {LocalizableString.InstallDefaultClose, "%ProductName%は、タイマーが切れると自動的に閉じてインストールを完了します。"},
                        {LocalizableString.UninstallHeaderText, "%OrganizationName%は%ProductName%のアンインストールを要求しています。"},
                        {LocalizableString.UninstallMainText, "アンインストール中にファイルが使用されていないことを確認するために、%ProductName%を閉じる必要があります。作業内容を保存し、アプリケーションを閉じてアンインストールを続行してください。"},
                        {LocalizableString.UninstallDefaultDefer, "アンインストールを最大%DeferralCount%回まで延期できます。"},
                        {LocalizableString.UninstallDefaultDeferByDate, "%DeferralDate%までアンインストールを延期できます。"},
                        {LocalizableString.UninstallDefaultAction, "タイマーが切れる前に何らかの操作が行われない場合、%ProductName%のアンインストールは延期されます。"},
                        {LocalizableString.UninstallDefaultClose, "%ProductName%は、タイマーが切れると自動的に閉じてアンインストールを完了します。"},
                        {LocalizableString.UpdateHeaderText, "%OrganizationName%は%ProductName%の更新を必要としています。"},
                        {LocalizableString.UpdateMainText, "更新中にファイルが使用されていないことを確認するために、%ProductName%を閉じる必要があります。作業を保存し、更新を進めるためにアプリケーションを閉じてください。"},
                        {LocalizableString.UpdateDefaultDefer, "更新は最大%DeferralCount%回まで延期できます。"},
                        {LocalizableString.UpdateDefaultDeferByDate, "%DeferralDate%まで更新を延期できます。"},
                        {LocalizableString.UpdateDefaultAction, "タイマーが切れる前に何も操作しないと、%ProductName% の更新は延期されます。"},
                        {LocalizableString.UpdateDefaultClose, "%ProductName%は、タイマーが切れると自動的に閉じて更新を完了します。"},
                        {LocalizableString.ConflictingAppsHeader, "すべての競合アプリ"},
                        {LocalizableString.CloseAllAndInstallButton, "すべて閉じてインストールする"},
                        {LocalizableString.CloseAllAndUninstallButton, "すべて閉じてアンインストールする"},
                        {LocalizableString.CloseAllAndUpdateButton, "すべて閉じて更新する"},
                        {LocalizableString.InstallSnoozeButton, "インストールを遅らせる"},
                        {LocalizableString.UninstallSnoozeButton, "アンインストールを遅らせる"},
                        {LocalizableString.UpdateSnoozeButton, "更新を遅らせる"},
                        {LocalizableString.Day, "日"},
                        {LocalizableString.Days, "日"},
                        {LocalizableString.Hour, "時間"},
                        {LocalizableString.Hours, "時間"},
                        {LocalizableString.Minute, "分"},
                        {LocalizableString.Minutes, "分"},
                        {LocalizableString.Second, "秒"},
                        {LocalizableString.Seconds, "秒"}
                    }
                },
                {
                   "xx",
                   new Dictionary<LocalizableString, string> {}
                }
            };

        #endregion

        #region Public Methods

        /// <summary>
        /// Answers whether a culture's two-letter language code has its own table. Only the neutral
        /// language part counts, so fr-FR and fr-CA both reduce to "fr" and both report true, and
        /// regional variants cannot be told apart. A false result does not stop Translate from
        /// working for that culture; it means the English phrases will be returned.
        /// </summary>
        public static bool IsLanguageSupported(System.Globalization.CultureInfo language)
        {
            // A null culture is rejected here with ArgumentNullException. The check must come
            // before the property read on the next line, which would otherwise fail with a
            // NullReferenceException that names no parameter.
            if (language == null) throw new ArgumentNullException("language");

            // Delegates to the string overload, so its rules apply to the derived code: the match
            // is case-sensitive and a blank code is rejected. For CultureInfo.InvariantCulture the
            // code is "iv", which is not a key, so the result is false.
            return IsLanguageSupported(language.TwoLetterISOLanguageName);
        }

        /// <summary>
        /// Checks a raw language code against the table keys without normalizing it. For example,
        /// "de" gives true, and "DE" gives false because the comparison is case-sensitive. "es"
        /// gives false. "xx" gives true because that key exists, even though its table is empty, so
        /// Translate answers every token for "xx" from English.
        /// </summary>
        public static bool IsLanguageSupported(string language)
        {
            // Null, empty and whitespace-only codes throw ArgumentException here instead of
            // returning false. The message is built by concatenation, so for null it reads " is
            // not a valid argument." with nothing in front. Translate treats the same inputs as
            // English, so a caller that checks support before translating must handle this
            // exception on its own.
            if (string.IsNullOrWhiteSpace(language)) throw new ArgumentException(language + " is not a valid argument.", "language");

            // This tests only whether the key exists. A supported code may still lack some tokens,
            // and Translate serves those from English.
            return _languageDictionary.ContainsKey(language);
        }

        /// <summary>
        /// Restores every intent's text on the settings object to the built-in phrases for its
        /// Culture, discarding any custom wording already stored. It calls the per-intent overload
        /// once for each of the three intents, so the result is the same as making those three
        /// calls separately.
        /// </summary>
        public static void ResetToDefault(LocalizedNotificationSettings localizedStrings)
        {
            // Checked here so that a null argument fails before any intent group is touched. The
            // per-intent overload repeats the check because it is public and can be called on its
            // own.
            if (localizedStrings == null) throw new ArgumentNullException("localizedStrings");

            // The order Install, Uninstall, Update matters only on failure. If a later call
            // throws, for example because a group such as UpdateStrings is null and gets
            // dereferenced, the groups already processed keep their new text and the object is
            // left partly reset.
            ResetToDefault(localizedStrings, NotificationIntent.Install);
            ResetToDefault(localizedStrings, NotificationIntent.Uninstall);
            // Only these three intents are reset by this overload; any other intent needs its own
            // call to the per-intent overload.
            ResetToDefault(localizedStrings, NotificationIntent.Update);
        }

        /// <summary>
        /// Overwrites the six strings of one intent's group with the default text for
        /// localizedStrings.Culture: the header, the main text, the count-based and date-based
        /// deferral policy lines, and the two default-action sentences. Button captions, the
        /// conflicting-apps header and the time-unit words are not written here. Each assignment
        /// goes through Translate, so an unsupported culture yields English text, and a supported
        /// one that lacks a token yields the English phrase for that token.
        /// </summary>
        public static void ResetToDefault(LocalizedNotificationSettings localizedStrings, NotificationIntent intent)
        {
            // The null check runs before the switch, so a call with a null object and an
            // out-of-range intent reports the null argument, not the bad intent.
            if (localizedStrings == null) throw new ArgumentNullException("localizedStrings");

            // Each case writes one group and then breaks, with no fall-through, so a call changes
            // only the chosen group. Culture is read again for every assignment, six times per
            // case. It must be non-null, because the CultureInfo overload of Translate reads its
            // property directly.
            switch (intent)
            {
                // Token names and property names differ here: DefaultDefer feeds
                // DeferralPolicyCount, DefaultDeferByDate feeds DeferralPolicyDate, DefaultAction
                // feeds DefaultActionDefer and DefaultClose feeds DefaultActionProceed. A property
                // added to a group must be paired with its matching token in all three cases.
                case NotificationIntent.Install:
                    // For a culture such as fr-FR this stores the French header, with
                    // %OrganizationName% and %ProductName% still present in the stored text.
                    localizedStrings.InstallStrings.Header = Translate(localizedStrings.Culture, LocalizableString.InstallHeaderText);
                    // MainText is a paragraph of several sentences held as one string. It is
                    // copied whole, with no wrapping, trimming or length limit applied here.
                    localizedStrings.InstallStrings.MainText = Translate(localizedStrings.Culture, LocalizableString.InstallMainText);
                    // DeferralPolicyCount receives the phrase that contains %DeferralCount%, and
                    // DeferralPolicyDate on the next line receives the one with %DeferralDate%.
                    // Both are written whatever deferral style is in use, because this method
                    // takes no policy input.
                    localizedStrings.InstallStrings.DeferralPolicyCount = Translate(localizedStrings.Culture, LocalizableString.InstallDefaultDefer);
                    localizedStrings.InstallStrings.DeferralPolicyDate = Translate(localizedStrings.Culture, LocalizableString.InstallDefaultDeferByDate);
                    // DefaultActionDefer gets the sentence saying the operation will be deferred
                    // when the timer runs out, and DefaultActionProceed gets the one saying the
                    // product will close. Both are filled, so either outcome has text.
                    localizedStrings.InstallStrings.DefaultActionDefer = Translate(localizedStrings.Culture, LocalizableString.InstallDefaultAction);
                    // This is the last write in the case. If a Translate call were to fail partway
                    // through, the properties written before it would already hold new text. With
                    // the current table, Translate does not throw for a non-null culture.
                    localizedStrings.InstallStrings.DefaultActionProceed = Translate(localizedStrings.Culture, LocalizableString.InstallDefaultClose);
                    break;
                // Mirrors the Install case token for token, writing into UninstallStrings with the
                // Uninstall tokens in the same property order.
                case NotificationIntent.Uninstall:
                    localizedStrings.UninstallStrings.Header = Translate(localizedStrings.Culture, LocalizableString.UninstallHeaderText);
                    localizedStrings.UninstallStrings.MainText = Translate(localizedStrings.Culture, LocalizableString.UninstallMainText);
                    localizedStrings.UninstallStrings.DeferralPolicyCount = Translate(localizedStrings.Culture, LocalizableString.UninstallDefaultDefer);
                    localizedStrings.UninstallStrings.DeferralPolicyDate = Translate(localizedStrings.Culture, LocalizableString.UninstallDefaultDeferByDate);
                    localizedStrings.UninstallStrings.DefaultActionDefer = Translate(localizedStrings.Culture, LocalizableString.UninstallDefaultAction);
                    localizedStrings.UninstallStrings.DefaultActionProceed = Translate(localizedStrings.Culture, LocalizableString.UninstallDefaultClose);
                    break;
                // Follows the same six-property pattern with the Update tokens and UpdateStrings.
                case NotificationIntent.Update:
                    localizedStrings.UpdateStrings.Header = Translate(localizedStrings.Culture, LocalizableString.UpdateHeaderText);
                    localizedStrings.UpdateStrings.MainText = Translate(localizedStrings.Culture, LocalizableString.UpdateMainText);
                    localizedStrings.UpdateStrings.DeferralPolicyCount = Translate(localizedStrings.Culture, LocalizableString.UpdateDefaultDefer);
                    localizedStrings.UpdateStrings.DeferralPolicyDate = Translate(localizedStrings.Culture, LocalizableString.UpdateDefaultDeferByDate);
                    localizedStrings.UpdateStrings.DefaultActionDefer = Translate(localizedStrings.Culture, LocalizableString.UpdateDefaultAction);
                    // Culture is read again on every call, so the groups are in the same language
                    // only if they were reset with the same Culture. Changing Culture between
                    // per-intent calls leaves different groups in different languages.
                    localizedStrings.UpdateStrings.DefaultActionProceed = Translate(localizedStrings.Culture, LocalizableString.UpdateDefaultClose);
                    break;
                // Any intent outside the three handled cases, such as one produced by casting an
                // arbitrary integer, throws ArgumentOutOfRangeException. Nothing has been written
                // at that point, because no assignment happens before the switch.
                default:
                    throw new ArgumentOutOfRangeException("intent");
            }
        }

        /// <summary>
        /// This entry point reduces the culture to its two-letter code and hands off to the string
        /// overload, so all fallback rules live in one place. For example, new CultureInfo("ja-JP")
        /// becomes "ja" and returns the Japanese phrase. new CultureInfo("es-ES") becomes "es",
        /// which is not a key, so it returns English.
        /// </summary>
        public static string Translate(System.Globalization.CultureInfo destinationCulture, LocalizableString token)
        {
            // destinationCulture must not be null. Its property is read directly here, so the
            // blank-code fallback in the other overload is never reached for a null culture.
            return Translate(destinationCulture.TwoLetterISOLanguageName, token);
        }

        /// <summary>
        /// Resolves a token in this order: a blank code becomes English, and an unknown code
        /// becomes English. A token missing from the chosen language comes from the English table.
        /// If English lacks it too, the token's own name is returned. Only a token value that is
        /// not a defined member produces an empty string. With the table as defined, no language
        /// string, including null, makes this method throw.
        /// </summary>
        public static string Translate(string destinationLanguage, LocalizableString token)
        {
            // Null, empty or whitespace codes become "en" here. The ContainsKey calls below would
            // throw ArgumentNullException on a null key, so this replacement also guards them.
            if (string.IsNullOrWhiteSpace(destinationLanguage))
                destinationLanguage = "en";

            // Values that are not named members of LocalizableString, for example
            // (LocalizableString)999, return an empty string here rather than a number or a name.
            // This check runs before the language fallback, so an undefined token yields empty
            // text in every language.
            if (!Enum.IsDefined(typeof (LocalizableString), token))
                return string.Empty;

            // An unknown code such as "es", or an upper-case "FR", is replaced by "en". From here
            // on the method indexes only keys that exist, so the indexers below cannot throw
            // KeyNotFoundException.
            if (!_languageDictionary.ContainsKey(destinationLanguage))
                destinationLanguage = "en";

            // Handles a language whose table lacks the token. The "xx" table is empty, so every
            // defined token takes this branch for it; for example, Translate("xx",
            // LocalizableString.Day) returns "day".
            if (!_languageDictionary[destinationLanguage].ContainsKey(token))
            {
                // The English table is checked even when destinationLanguage is already "en". In
                // that case the lookup fails again and the enum member name is returned. A defined
                // token with no English entry therefore shows as its identifier rather than as
                // empty text.
                return _languageDictionary["en"].ContainsKey(token) ? _languageDictionary["en"][token] : token.ToString();
            }

            // This is the normal path, where the code exists and has the token; for example,
            // Translate("de", LocalizableString.Hours) returns "stunden". The stored string is
            // returned unchanged, including its placeholders and any leading '&', so callers must
            // do their own substitution. Singular and plural unit words are separate tokens, and
            // the caller chooses between them.
            return _languageDictionary[destinationLanguage][token];
        }

        #endregion
    }
}
