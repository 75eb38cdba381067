Module ErrorMessages_de
    ''' <summary>
    ''' Short message per code, created empty when the module is first accessed and filled only by
    ''' init. It is a public, mutable field, so other code can add or overwrite entries. The indexer
    ''' throws KeyNotFoundException for a code that was never added, for example 9, 15, 316 or
    ''' anything between 207 and 300, so TryGetValue or ContainsKey is the way to test a code first.
    ''' </summary>
    Public ErrorMessageMap As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Optional longer explanation under the same integer codes. Far fewer codes have an entry here
    ''' than in ErrorMessageMap: code 10 has both a message and a hint, but code 8 has only a
    ''' message. A lookup here must therefore expect a miss even for a valid code.
    ''' </summary>
    Public ErrorDescMap As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Fills both maps in a single pass of Add calls, ordered by code. It must run before any
    ''' lookup, because before it both maps are empty. Calling it again throws ArgumentException at
    ''' the first Add, for key 0, since that key is already present. The exception leaves the
    ''' entries from the first run in place.
    ''' </summary>
    Public Sub init()

        ' Code 0 means success but gets a text like every failure code does, so a result of 0 can
        ' go through the same lookup as any error.
        ErrorMessageMap.Add(0, "Erfolg.")
        ' Codes 1 to 8 cover session, parameter, protocol, outdated-version, lookup, lockout,
        ' device-activation and recipient cases. Some of them are paired with a hint right after
        ' the message, and others stand alone.
        ErrorMessageMap.Add(1, "Ungültige Session. Bitte prüfen Sie ihre Internet-Verbindung.")
        ErrorMessageMap.Add(2, "Fehlende Parameter.")
        ' Visual Basic string literals have no backslash escapes, so "\n" here is two characters,
        ' a backslash and an n, not a line break. To show it as a paragraph break, the sequence
        ' has to be replaced, and this applies to every "\n" in this method, in messages as well
        ' as hints.
        ErrorDescMap.Add(2, "Ursache ist meist eine veraltete Programmversion oder eine schlechte Internet Verbindungsqualität.\n\nVersuchen Sie es zuerst noch einmal. Sollte auch eine Aktualisierung der Software nicht helfen, wenden Sie sich bitte an den Support Ihres selnemex-Providers.")
        ErrorMessageMap.Add(3, "Falsches Protokoll! Geben Sie in der Konfiguration eine https:// Verbindung für selnemex an (SSL).")
        ErrorMessageMap.Add(4, "selnemex-Software veraltet!")
        ErrorDescMap.Add(4, "Bitte aktualisieren Sie Ihre Installation mit der neuesten Software Ihres selnemex-Providers. Diese Version kann leider nicht mehr verwendet werden.")
        ErrorMessageMap.Add(5, "Ihr selnemex Provider unterstützt den selnemex Provider Lookup Service nicht.")
        ErrorDescMap.Add(5, "Bitte wählen Sie Ihren selnemex Provider und geben Sie Ihren selnemex Benutzername anstatt der eben angegebenen E-Mail Adresse um sich auf die alte Methode anzumelden. In vielen Fällen ist der Benutzername identisch zur E-Mail-Adresse.")
        ' The ten-minute wait is only text in the message, and nothing in this module measures or
        ' enforces it. The same holds for the limit of 500 recipients at code 12 and the hourly
        ' reset limit at code 54.
        ErrorMessageMap.Add(6, "Das Konto wurde wegen Verdacht auf Missbrauch gesperrt. Bitte versuchen Sie es in 10 Minuten noch einmal.")
        ErrorMessageMap.Add(7, "Bitte jetzt das Gerät freischalten.")
        ErrorDescMap.Add(7, "Es wurde eine SMS an Ihr Mobilgerät gesendet. Öffnen Sie den darin enthaltenen Link um dieses Gerät freizuschalten.")
        ErrorMessageMap.Add(8, "Mindestens einer der angegebenen Empfänger verfügt nicht über ein selnemex-Konto.")

        ' 9 is deprecated

        ErrorMessageMap.Add(10, "Ungültiger Login oder falsches Kennwort.")
        ' This hint pairs with code 10, added just above. For example, ErrorMessageMap(10) returns
        ' the invalid-login text, and ErrorDescMap(10) separately returns the case-sensitivity
        ' advice. Keys 9 and 15 are skipped, so both maps miss for them.
        ErrorDescMap.Add(10, "Beachten Sie auch Groß- und Kleinschreibung.\n\nUm diese Angaben zu ändern, öffnen Sie die Konfiguration Ihrer selnemex Software und passen Sie die Angaben an.")
        ErrorMessageMap.Add(11, "Ungültige Identitäts-Datei.")
        ErrorDescMap.Add(11, "Dieser Fehler entsteht meist durch den Wechsel von Hardware. Um das Problem zu lösen, löschen Sie die aktuelle Identitäts-Datei und/oder fordern Sie Ihre Identitäts-Datei neu an (Konfigurations-Dialog).")
        ' Code 12 has no hint, so ErrorDescMap.TryGetValue(12, ...) returns False even though the
        ' message exists.
        ErrorMessageMap.Add(12, "Maximal 500 Empfänger je Vorgang erlaubt.")
        ErrorMessageMap.Add(13, "Das monatliche Limit für Transaktionen wurde erreicht.")
        ErrorDescMap.Add(13, "Bitte nehmen Sie mit Ihrem selnemex-Provider Kontakt auf um dieses Limit hochzusetzen.")
        ErrorMessageMap.Add(14, "Das monatliche Limit für kostenfreie Transaktionen wurde erreicht.")
        ' Codes 13 and 14 differ only in which monthly limit was reached, and each carries its own
        ' hint with a different remedy.
        ErrorDescMap.Add(14, "Um weitere selnemex-Nachrichten versenden zu können, müssen Sie ein Upgrade auf einen regimail professional Account durchführen. Sie finden diese Option in Ihrem Webportal.")

        ' 15 is deprecated

        ErrorMessageMap.Add(16, "Ungültige Session-Datei.")
        ErrorMessageMap.Add(17, "Ungültige E-Mail Adresse für Kommunikation und Benachrichtigungen.")
        ' The hint for 17 refers to the configured sender address. It is plain text with no
        ' placeholder, so it needs no substitution.
        ErrorDescMap.Add(17, "Die E-Mail Adresse, welche Sie als Absender und Antwortadresse und für Provider Benachrichtigungen angegeben haben, muss eine in Ihrem selnemex Account registrierte e-Mail Adresse sein. Bitte prüfen Sie die angegebene Absender-Adresse oder die Einstellungen Ihres selnemex Client.")
        ErrorMessageMap.Add(18, "Ungültiger Login mit altem Kennwort.")
        ErrorDescMap.Add(18, "Sie versuchen, Sich mit Ihrem alten Kennwort einzuloggen. Dieses wurde aber inzwischen geändert. Bitte konfigurieren Sie diese Software so, dass sie das neue Kennwort benutzt.")
        ErrorMessageMap.Add(19, "Der angegebene Benutzer ist noch kein selnemex-Benutzer.")
        ErrorDescMap.Add(19, "Die von Ihnen angegebene E-Mail-Adresse ist noch kein selnemex-Benutzer. Möglicherweise möchten Sie ihn zuerst zu selnemex einladen?")
        ErrorMessageMap.Add(20, "Diese Transaktion kann leider nicht geöffnet werden.")
        ' The hint for 20 contains two placeholders, <emails> and <provider>, stored as they are.
        ' The address list and the provider name have to be inserted before display, or the raw
        ' tokens appear in the text.
        ErrorDescMap.Add(20, "Das kann folgende Ursachen haben:\n\n- Sie sind nicht der rechtmäßige Empfänger\n- Sie haben die E-Mail Adresse nicht für selnemex freigeschaltet\n\nUm die Nachricht zu öffnen, muss eine dieser Adressen Ihnen gehören:\n<emails>\n\nDiese Adresse müssen Sie im Portal Ihres selnemex Anbieters (<provider>) freischalten.")

        ErrorMessageMap.Add(21, "Diese Transaktion kann leider nicht geöffnet werden. Der Absender dieser Transaktion bestimmte, dass der Empfänger authentifiziert sein muss.")
        ' Codes 21 and 22 describe the two sides of one authentication requirement, the sender's
        ' rule and the reader's own setting, and each gets a hint.
        ErrorDescMap.Add(21, "Ihre Authentifizierung ist nicht ausreichend. Bitte besuchen Sie ihr Portal und starten Sie die Authentifizierung. Sollten Sie diese Option nicht finden, kontaktieren Sie bitte ihren selnemex Provider Support.")

        ErrorMessageMap.Add(22, "Die Nachricht wird nicht geöffnet, da Sie nur Nachrichten von ausreichend authentifizierten Benutzern öffnen möchten.")
        ErrorDescMap.Add(22, "Sie können diese Option im Webmenü ändern.")
        ErrorMessageMap.Add(23, "Der Clearing-Service hat bei der Prüfung der Absender-Identität eine Abweichung festgestellt und liefert den Nachrichtenschlüssel nicht aus.")
        ErrorDescMap.Add(23, "Bitte informieren Sie den Absender und bitten Sie Ihn, die Nachricht erneut zuzustellen.")
        ErrorMessageMap.Add(24, "Der Clearing-Service kann den Schlüssel nicht ausliefern, da der Absender (oder dessen selnemex-Provider) die Auslieferung über ein Clearing-Roaming untersagt hat.")
        ErrorDescMap.Add(24, "Bitte informieren Sie den Absender und bitten Sie Ihn, die Nachricht so zuzustellen, dass Sie diese öffnen dürfen.")

        ErrorMessageMap.Add(25, "Diese Transaktion kann leider nicht geöffnet werden, da Sie nicht der berechtigte Empfänger sind.")
        ' Code 25 stores exactly the same hint text as code 20, including the <emails> and
        ' <provider> tokens, under its own key. Editing one does not change the other.
        ErrorDescMap.Add(25, "Das kann folgende Ursachen haben:\n\n- Sie sind nicht der rechtmäßige Empfänger\n- Sie haben die E-Mail Adresse nicht für selnemex freigeschaltet\n\nUm die Nachricht zu öffnen, muss eine dieser Adressen Ihnen gehören:\n<emails>\n\nDiese Adresse müssen Sie im Portal Ihres selnemex Anbieters (<provider>) freischalten.")

        ErrorMessageMap.Add(26, "Der Upload ist Ihnen nicht erlaubt.")
        ErrorDescMap.Add(26, "Die Erlaubnis zum Upload der RGF-Datei muß vom selnemex-Anbieter freigeschaltet sein (zB für regipay plus).")

        ' Numbering jumps from 26 to 30 and then to 40, so lookups of 27 to 29 and 31 to 39 miss
        ' both maps.
        ErrorMessageMap.Add(30, "Die Identitäts-Datei kann leider nicht ausgeliefert werden. Beachten Sie, dass Sie zuerst authentifiziert sein müssen.")
        ErrorMessageMap.Add(40, "Ihre regimail professional-Mitgliedschaft ist inzwischen leider beendet.")
        ErrorDescMap.Add(40, "Um selnemex Nachrichten versenden zu können, müssen Sie im Portal Ihre Premium Mitgliedschaft verlängern oder beantragen. Als Standard-Mitglied können Sie weiterhin selnemex Nachrichten kostenlos öffnen und lesen.")
        ErrorMessageMap.Add(42, "Der eingegebene Freischaltcode ist leider nicht korrekt für diese Identitäts-Datei!")
        ErrorDescMap.Add(42, "Der Freischaltcode muss exakt so eingegeben werden, wie Sie ihn erhalten haben. Beachten Sie auch Groß-Kleinschreibung.")
        ErrorMessageMap.Add(43, "Sie dürfen keine regibill Transaktionen starten.")
        ' The hints for 43 and 44 are identical strings stored twice under separate keys.
        ErrorDescMap.Add(43, "Kontaktieren Sie Ihren selnemex-Provider um diese Funktion freizuschalten.")
        ErrorMessageMap.Add(44, "Sie dürfen keine regipay Transaktionen starten.")
        ErrorDescMap.Add(44, "Kontaktieren Sie Ihren selnemex-Provider um diese Funktion freizuschalten.")
        ' Here the message itself, not the hint, carries the <email> token and a "\n".
        ' Substitution and line-break handling therefore have to be applied to messages too, not
        ' only to hints.
        ErrorMessageMap.Add(45, "Eine der Empfänger E-Mail Adressen ist durch Ihre regipay Blockierungsliste gesperrt.\nBetroffene Adresse oder Dokument: <email>")
        ErrorDescMap.Add(45, "Im Portal Ihres selnemex-Provider definieren Sie eine Liste mit Domains, an welche Sie keine regipay Nachrichten versenden möchten. Die betroffene Transaktion ist aber an eine betroffene Adresse addressiert. Passen Sie die Empfängeradresse entsprechend an.")
        ErrorMessageMap.Add(46, "Sie dürfen keine eigenen regiboxen anlegen.")
        ErrorDescMap.Add(46, "Loggen Sie sich im Web-Portal Ihres selnemex-Providers ein und bestellen Sie regibox. Wenn Sie diese Funktion dort nicht finden können, kontaktieren Sie bitte den Support Ihres selnemex-Providers.")
        ErrorMessageMap.Add(47, "Dieser regibox-Besitzer überschreitet sein Größenlimit.")
        ErrorMessageMap.Add(48, "Diese regibox konnte nicht gefunden werden.")
        ErrorMessageMap.Add(49, "Maximum erreicht oder überschritten.")

        ' Keys 50 and 51 are never added. The hint for 52 holds a web address as part of its text.
        ErrorMessageMap.Add(52, "Es gab ein Problem beim sicheren Zugriff auf das Internet (SSL/TLS Handshake fehlgeschlagen).")
        ErrorDescMap.Add(52, "Bitte berichten Sie diesen Fehler mit diesem Text an Ihren Netzwerk-Administrator. In den allermeisten Fällen ist ein zu restriktiv eingerichteter Proxy-Server die Ursache. Stellen Sie Sicher dass dieser PC alle notwendigen Ziele im Internet erreichen kann. Dazu gehören auch die Zertifikats-Wiederrufslisten (CRL) von SSL-Zertifikaten! Sie können hier mehr erfahren: http://www.selnemex.com/checkWhitelist.php")

        ErrorMessageMap.Add(53, "Ihr selnemex Provider führt gerade Wartungsarbeiten an regibox durch. Bitte versuchen Sie es später noch einmal.")
        ErrorMessageMap.Add(54, "Mehr als 10 Kennwort Zurücksetzungs Operationen sind pro Stunde nicht erlaubt.Bitte warten Sie mindestens 1 Stunde bevor Sie es nochmal versuchen.")
        ErrorMessageMap.Add(55, "Der selnemex Provider Lookup Service (PLS) konnte Ihre Verbindung zu einem selnemex provider nicht ermitteln.")
        ErrorDescMap.Add(55, "Bitte benutzen Sie den nächsten Dialog zur Konfiguration. Sie müssen dabei den selnemex Benutzernamen anstatt Ihrer E-Mail Adresse angeben.")

        ErrorMessageMap.Add(56, "Ihr selnemex Provider befindet sich im Wartungszustand. Bitte versuchen Sie es später noch einmal.")
        ErrorMessageMap.Add(57, "Der selnemex Clearing Service befindet sich im Wartungszustand. Bitte versuchen Sie es später noch einmal.")
        ErrorMessageMap.Add(58, "Internet Verbindungsproblem.")
        ErrorDescMap.Add(58, "Bitte prüfen Sie Ihre Firewall-, Proxy- und Internet-Einstellungen.\n\nWenn Sie einen Proxy mit Authentifizierung benutzen, so können Sie die benötigten Angaben in der Konfiguration des selnemex-Programmes eintragen.")

        ErrorMessageMap.Add(59, "Interner Protokollfehler.")
        ErrorDescMap.Add(59, "In vielen Fällen sind fehlende Proxy-Server Angaben die Ursache für diesen Fehler. Bitte prüfen Sie, ob Sie für den Internet-Zugriff einen Proxy-Server benötigen. Falls dem so ist, tragen Sie dessen Daten in die zugehörigen selnemex Dialoge ein.\nBitte stellen Sie auch sicher, dass Sie die neueste Programmversion verwenden und Ihre Internet-Verbindung funktioniert.")
        ErrorMessageMap.Add(60, "Datei nicht gefunden: <file>")
        ErrorMessageMap.Add(61, "Keine entschlüsselte selnemex-datei vorhanden.")
        ErrorMessageMap.Add(62, "Header-Informationen nicht gefunden.")
        ErrorDescMap.Add(62, "Die übergebene Datei scheint keine selnemex Datei zu sein.")
        ErrorMessageMap.Add(63, "FileID nicht erlaubt.")
        ' Codes 64 and 71 both name a parameter problem and suggest updating the program, but they
        ' are distinct keys with distinct texts.
        ErrorMessageMap.Add(64, "Fehlende Parameter-Angabe. Bitte stellen Sie sicher, dass Sie die neueste Programmversion verwenden.")
        ErrorMessageMap.Add(65, "Kann die Identitäts-Datei nicht öffnen.")
        ErrorMessageMap.Add(66, "Für diese Funktion müssen Sie eine Verbindung zum selnemex-Provider haben.")
        ErrorMessageMap.Add(67, "Bitte definieren Sie zuerst eine selnemex-Datei.")
        ErrorMessageMap.Add(68, "Das Programm hat zu wenig Speicherplatz. Versuchen Sie bitte kleinere Dateien anzuhängen.")
        ErrorMessageMap.Add(69, "Eine Datei kann nicht geöffnet werden. Prüfen Sie den Speicherort und Ihre Berechtigungen.")
        ErrorMessageMap.Add(70, "Leider kann das Programm nicht auf das Benutzer-Home-Verzeichnis zugreifen. Prüfen Sie bitte die Rechte.")
        ErrorMessageMap.Add(71, "Falsche Parameter-Länge. Bitte stellen Sie sicher, dass Sie die neueste Programmversion verwenden.")
        ErrorMessageMap.Add(72, "Eine oder mehrere E-Mail Adressen sind ungültig.")
        ErrorMessageMap.Add(73, "Fehler beim kopieren an den Zielpfad. Prüfen Sie die Berechtigungen.")
        ErrorMessageMap.Add(74, "Im Dokument konnten keine gültigen regibill Angaben gefunden werden.")
        ErrorDescMap.Add(74, "Es scheint keine regibill Datei zu sein.")
        ErrorMessageMap.Add(75, "Eine oder mehrere Systemabhängigkeit (.dll oder .so) fehlt. Installieren Sie die Software noch einmal.")
        ErrorMessageMap.Add(76, "Sie müssen mit einem ausreichend authentifizierten Benutzer angemeldet sein (mit individueller Identitäts-Datei).")
        ErrorMessageMap.Add(77, "Ungültiger Parameter.")
        ErrorDescMap.Add(77, "Möglicherweise ist eine Eingabe ungültig oder ein Wert ist falsch gesetzt (zum Beispiel Wiedervorlage etc.).")
        ErrorMessageMap.Add(78, "Die übergebene Datei ist bereits ein regibill Dokument.")
        ErrorDescMap.Add(78, "Wenn ein Dokument bereits ein registriertes regibill Dokument ist, können Sie es nicht noch einmal zu einem regibill Dokument wandeln.")
        ErrorMessageMap.Add(79, "Es ist nur ein Empfänger je Nachricht erlaubt.")

        ErrorMessageMap.Add(80, "Diese Nachricht verwendet eine Kompression oder Verschlüsselung mit welcher dieser selnemex client nicht umgehen kann.")
        ErrorDescMap.Add(80, "Bitte aktualisieren Sie ihre selnemex Software auf die neueste Version.")
        ErrorMessageMap.Add(81, "Die selnemex Provider Signatur ist ungültig oder fehlt.")
        ErrorMessageMap.Add(82, "Die selnemex Provider Antwort Signatur ist ungültig.")
        ErrorMessageMap.Add(83, "Die Datei '<file>' kann nicht angezeigt oder geöffnet werden. Der Zugriff auf den externen Speicherort wurde verweigert.")
        ErrorMessageMap.Add(84, "Das PDF Dokument '<file>' kann nicht verarbeitet werden.")
        ErrorMessageMap.Add(85, "Leider kann das Programm nicht den Pfad '<path>'  anlegen. Prüfen Sie bitte die Rechte.")

        ' Codes 96 to 99 are general cases: overflow, unsupported function, cancel by the user and
        ' internal server error.
        ErrorMessageMap.Add(96, "Überlauf.")
        ErrorMessageMap.Add(97, "Ihr selnemex Provider unterstützt diese Funktion nicht. Bitte kontaktieren Sie Ihren selnemex Provider Support um zu erfahren ob diese Funktion in Zukunft unterstützt wird.")
        ErrorMessageMap.Add(98, "Abbruch durch Benutzer.")
        ErrorMessageMap.Add(99, "Leider ist ein interner Server-Fehler aufgetreten. Bitte kontaktieren Sie den zuständigen Programm-Support.")
        ' The hint for 99 is nothing but the <details> token. If it is shown without substitution,
        ' the reader sees only that token, so the detail text has to be put in its place.
        ErrorDescMap.Add(99, "<details>")

        ' Codes 200 to 206 concern certificate, name, mobile number, SMS code and permission
        ' checks, and none of them has a hint. Keys 100 to 199 are never added.
        ErrorMessageMap.Add(200, "Ungültiges oder unlesbares Zertifikat.")
        ErrorMessageMap.Add(201, "Die E-Mail Adresse aus Ihrem Zertifikat stimmt nicht mit Ihren selnemex Benutzerdaten überein.")
        ErrorMessageMap.Add(202, "Die Namensangaben aus Ihrem Zertifikat stimmen nicht mit den Angaben in Ihrem selnemex Konto überein.")
        ErrorMessageMap.Add(203, "Um eine Authentifizierung durchzuführen, muss Ihre Mobilfunknummer in den selnemex Benutzerdaten angegeben sein.")
        ErrorMessageMap.Add(204, "Wir konnten Ihnen den Freischaltcode nicht per SMS zusenden.")
        ErrorMessageMap.Add(205, "Ihr selnemex Provider unterstützt diese Authentifizierungsmethode nicht.")
        ErrorMessageMap.Add(206, "Sie haben nicht genug Rechte, um diese Operation durchführen zu können.")

        ErrorMessageMap.Add(301, "Sie sind bereits ein Nutzer dieser regibox unter dem Namen '<boxname>'.")
        ErrorMessageMap.Add(302, "Sie haben bereits eine Datei oder einen Ordner mit dem Namen '<name>'. Bitte wählen Sie einen anderen regibox-Namen oder benennen Sie die bestehende Datei um.")
        ErrorMessageMap.Add(303, "Dieser Nutzer ist der Besitzer dieser regibox und kann nicht eingeladen werden.")
        ' Inside a Visual Basic literal, "" is one double-quote character, so the displayed list
        ' of forbidden characters ends with a single quote mark. The \\ stays as two backslashes
        ' because no escaping applies.
        ErrorMessageMap.Add(304, "Der Dateiname '<name>' ist ungültig. Die Datei wird ignoriert. Vermeiden Sie Sonderzeichen (/?\\<>:*|"") und 'lptN', 'comN', 'con', 'nul' oder 'prn'.")
        ErrorMessageMap.Add(305, "Sie haben schon eine Einladung zu dieser regibox angenommen.")
        ErrorMessageMap.Add(306, "Sie haben bereits eine regibox mit dem Namen '<boxname>'. Bitte wählen Sie einen anderen regibox-Namen.")
        ' The <error> token follows a "\n", so the underlying error text lands on its own line
        ' only once that sequence is converted into a line break.
        ErrorMessageMap.Add(307, "Es hat einen Datenbank Fehler gegeben. Die Fehlermeldung:\n<error>")
        ErrorMessageMap.Add(308, "Konnte die Datenbank '<db>' nicht öffnen.")
        ErrorMessageMap.Add(309, "Konnte Nachricht nicht versenden. Fehler:\n\n<error>.")
        ErrorMessageMap.Add(310, "Die Konfiguration ist aufgrund von Hardware-Änderungen oder einer Aktualisierung ungültig.")

        ' Codes 311 and 312 are status labels rather than failures. They sit in the same map so
        ' that they use the same lookup by code.
        ErrorMessageMap.Add(311, "Online.")
        ErrorMessageMap.Add(312, "Offline.")

        ErrorMessageMap.Add(313, "Ihre Änderungen an der Datei '<file>' haben die Änderungen von '<author>' vom <date> überschrieben.")
        ErrorMessageMap.Add(314, "Sie haben in dieser regibox keine Schreibberechtigung, haben aber die Datei '<name>' hinzugefügt oder verändert. Diese Änderungen werden nicht in die regibox hochgeladen! Ihre Datei wird auch überschrieben werden, wenn Änderungen an dieser Datei aus der regibox heruntergeladen werden. Bitte speichern Sie die Datei daher an einem anderen Ort ausserhalb dieser regibox.")
        ErrorMessageMap.Add(315, "Die Datenbank zeigt nicht an, ob eine andere Instanz von regibox ausgeführt wird. Überprüfen Sie die laufenden Prozesse.")
        ' deprecated message 316
        ErrorMessageMap.Add(317, "In dieser Datenbank wird bereits eine regibox-Instanz ausgeführt.")
        ' Key 316 is never added, and 317 is added just before this line.
        ErrorMessageMap.Add(318, "Die letzte Version der Datei '<file>' scheint defekt zu sein. Um weitere Download-Versuche zu verhindern, wurde für diese Datei 'Lokale Kopie' ausgeschaltet. Sie könnten den Erzeuger der Datei bitten, eine neue Version zu erstellen.")
        ErrorMessageMap.Add(319, "Die regibox '<boxname>' wurde entfernt, denn die Nutzerdaten waren nicht mehr gültig. Dies geschieht, wenn ein Nutzer entfernt wird.")
        ' This message uses four tokens: <boxname>, <providerVersion>, <minProviderVersion> and
        ' <providerUrl>. Each must be replaced separately, and nothing here compares the two
        ' version values.
        ErrorMessageMap.Add(320, "Der selnemex-Anbieter, welcher die regibox '<boxname>' hostet, ist auf Version '<providerVersion>'. Dieser regibox Client ist aber leider nur mit Version '<minProviderVersion>' oder höher kompatibel. Sie könnten den Administrator von '<providerUrl>' ansprechen, ob er seinen selnemex-Provider nicht aktualisieren möchte.")
        ErrorMessageMap.Add(321, "Konnte <email> nicht einladen.")
        ErrorMessageMap.Add(322, "Der Ordner der regibox '<boxname>' wurde entfernt. Daher wurde die Synchronisation dieser regibox gestoppt.")
        ' Code 323 is advice about a port choice rather than a failure report. The hang it warns
        ' of is only described in the text, not handled here.
        ErrorMessageMap.Add(323, "Versuchen Sie nicht Port 465, da sich libcurl aufhängen könnte.")
        ErrorMessageMap.Add(324, "Die Datei '<file>' existiert bereits und kann nicht überschrieben werden.")
        ErrorMessageMap.Add(325, "Der aktuelle Instanzstatus ist für diesen Aufruf ungültig.")
        ErrorMessageMap.Add(326, "Die angegebene UID ist ungültig.")
        ErrorMessageMap.Add(327, "Der angegebene Pfad ist ein Ordner.")
        ErrorMessageMap.Add(328, "Der Dateiname '<file>' ist ungültig. Bitte wählen Sie einen anderen Namen. Vermeiden Sie Sonderzeichen (/?\\<>:*|"") und 'lptN', 'comN', 'con', 'nul' oder 'prn'.")
        ErrorMessageMap.Add(329, "Die angegebene Rollen-ID ist ungültig.")
        ErrorMessageMap.Add(330, "Die regibox wurde nicht übermittelt und kann daher nicht entfernt werden.")
        ' The message contains two "\n" pairs and names a menu path in parentheses as literal
        ' text. It has no separate hint.
        ErrorMessageMap.Add(331, "Ohne aktiven regibox-Account können Sie nur maximal eine regibox gleichzeitig verwenden.\n\nSie müssten die bestehende regibox aus Ihrer regibox-Liste entfernen um diese Einladung annehmen zu können (regibox bearbeiten -> Nutzerschaft beenden).")
        ErrorMessageMap.Add(332, "Diese regibox-Einladung ist ungültig.")
        ErrorMessageMap.Add(333, "Die Regibox '<boxname>' ist beschädigt worden.")
        ' Code 333 is the last code with a hint before the fallback entry, and its hint says the
        ' damaged box no longer accepts file changes.
        ErrorDescMap.Add(333, "Dies ist höchstwahrscheinlich irgendwann in der Vergangenheit passiert. In dieser Box werden keine Dateiänderungen mehr akzeptiert. Bitte legen Sie stattdessen eine neue Box an.")
        ErrorMessageMap.Add(334, "Der Ordner '<file>' wurde entfernt.")
        ErrorMessageMap.Add(335, "Der Ordner '<file>' ist nicht leer.")

        ' Code 999 stands far apart from the rest, and its message says the code is undefined.
        ' Nothing in this module maps an unknown code to 999, so a caller wanting that fallback
        ' has to choose it after a failed lookup.
        ErrorMessageMap.Add(999, "Fehlercode nicht definiert.")
        ' This Add is the last statement. If init returns without an exception, every key added
        ' above is present in both maps as written.
        ErrorDescMap.Add(999, "Leider gibt es keine näheren Informationen zur Fehlerursache. Bitte prüfen Sie, ob Ihre Angaben vollständig sind. Sollte der Fehler weiterhin auftreten, wenden Sie sich bitte an den Support Ihres selnemex-Providers.")
    End Sub

End Module
