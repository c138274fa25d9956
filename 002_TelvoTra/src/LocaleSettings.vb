''' <summary>
''' Turns numeric message codes into user-interface text in German, Dutch or English, picking the
''' language from a locale id read from the current user's registry settings. GetLcId resolves that
''' id and caches it in ms_nLCID. GetLocaleId exposes the id, and GetLocalizedString switches on it
''' to choose a language block, then on the message code to choose the text. The first call of
''' either public function triggers the lookup. Once a nonzero id is stored, later calls reuse it
''' without touching the registry. A code that the chosen block lacks yields the caller's fallback
''' text, not another language's entry.
''' </summary>
Module LocaleSettings

	''' <summary>
	''' cached locale id
	''' </summary>
	Private ms_nLCID As Integer = 0

	''' <summary>
	''' Resolves the user's locale id and keeps it in ms_nLCID, where zero means not yet resolved.
	''' It reads the Languages value from the user profile key and falls back to the MuiCached key.
	''' It takes the first entry of a multi-string value and accepts either a number or a culture
	''' name. Every path that finds nothing, or that throws from the registry or CultureInfo, ends
	''' in 1033. The result is therefore nonzero unless the registry text is literally a number that
	''' parses to zero.
	''' </summary>
	Private Function GetLcId() As Integer

		' The zero test is the cache check, so the registry work runs only while no id has been
		' stored. A parsed value of 0 cannot be told apart from "unresolved", and in that case the
		' lookup repeats on the next call.
		If ms_nLCID = 0 Then
			' The Try covers both registry reads and the CultureInfo constructor. A registry error
			' or an unknown culture name therefore ends in the Catch's English default instead of
			' reaching the caller.
			Try
				'try USER-LANGUAGE first
				Dim sValue As Object = Microsoft.Win32.Registry.GetValue(
				"HKEY_CURRENT_USER\Control Panel\International\User Profile", "Languages", Nothing)
				' Registry.GetValue is given Nothing as its default, so it yields Nothing both
				' when the key is absent and when the Languages value is absent. Either case moves
				' on to the second key.
				If sValue Is Nothing Then
					'fallback to SYSTEM LANG
					sValue = Microsoft.Win32.Registry.GetValue(
					"HKEY_CURRENT_USER\Control Panel\Desktop\MuiCached", "Languages", Nothing)
				End If
				' The text 1031 or the first language tag, e.g. de-DE, selects German; 1043 or nl-NL
				' selects Dutch. Any other text falls
				' through to English.
				If TypeOf sValue Is String() AndAlso CType(sValue, String()).Length > 0 Then sValue = CType(sValue, String())(0)
				' Int32.TryParse writes straight into the cache field. On success a numeric text
				' such as "1043" is stored and returned at once. On failure TryParse sets the
				' field to 0, which the culture-name step and the zero test below rely on. A
				' multi-string value with no entries is not unwrapped, so its ToString is the
				' array type name, and that text goes on to the culture-name step.
				If Not sValue Is Nothing AndAlso Int32.TryParse(sValue.ToString, ms_nLCID) Then Return ms_nLCID
				' A non-numeric text is treated as a culture name and converted to its LCID:
				' "nl-NL" gives 1043 and "de-DE" gives 1031. "de-AT" gives 3079, which
				' GetLocalizedString does not list, so it shows English. A name that CultureInfo
				' rejects throws and lands in the Catch.
				If Not sValue Is Nothing Then ms_nLCID = New System.Globalization.CultureInfo(sValue.ToString).LCID
				' Returning here leaves the culture-derived id as the cached value. Only a zero id
				' goes on to the English default below.
				If ms_nLCID <> 0 Then Return ms_nLCID
				' No locale id was found. Storing 1033 makes English
				' the remembered result, so the registry is not read again.
				ms_nLCID = 1033 'EN
			Catch ex As Exception
				' Storing 1033 here, not just returning it, caches the failure as well. A registry
				' or culture error is then not retried on later calls, and the discarded exception
				' is not reported anywhere.
				ms_nLCID = 1033 'EN
			End Try
		End If
		' Reached when the cache was already filled or after the Catch stored 1033. The value
		' returned is the one kept in the field, so repeated calls agree.
		Return ms_nLCID

	End Function

	''' <summary>
	''' Public route to the same cached id that GetLocalizedString switches on, so callers outside
	''' the module see the language actually used for texts.
	''' </summary>
	Public Function GetLocaleId() As Integer
		' Delegates without extra work, so both public functions share one cache and at most one
		' registry lookup once a nonzero id is stored.
		Return GetLcId()
	End Function

	''' <summary>
	''' translates given  stringcode to current language
	''' </summary>
	''' <param name="a_nStr"></param>
	''' <param name="a_sValue">fallback value</param>
	''' <returns>current language text</returns>
	Public Function GetLocalizedString(ByVal a_nStr As Integer, ByVal a_sValue As String) As String
		' The language is chosen by exact match on the id. Only 1031 and 1043 have their own
		' blocks, and every other id uses the English block, including regional variants such as
		' 3079 or 2067. Inside a block the message code picks the text. No inner Select has a Case
		' Else, so an unknown code falls through both Selects to the fallback at the end. Example:
		' code 102 with id 1031 returns the German mobile-number text, while code 999 with the
		' same id returns a_sValue.
		Select Case GetLcId()
			' Codes in this block run from 101 to 135, and each means the same message as that
			' code in the Dutch and English blocks. A new message needs a case in all three
			' blocks. Otherwise a language lacking it returns the caller's fallback, not English
			' text.
			Case 1031  'DE####################################################################################
				Select Case a_nStr
					Case  101 ' charge
						Return "Gebühr"
					' Placeholders such as %1 come back as literal text, and this function
					' substitutes nothing. Any replacement happens after the lookup, so every
					' translation of a code has to keep the same placeholder tokens.
					Case  102 ' invalidMobile_WithDetails
						Return "Ungültige Mobilfunknummer Nr. %1"
					Case  103 ' defaultDescription
						Return "Keine Beschreibung verfügbar!"
					' The angle brackets around %1 and the digit legend are part of the returned
					' text, not syntax this function interprets.
					Case  104 ' email
						Return "E-Mail"
					Case  105 ' canSFTPMoveError_Context
						Return "Versehentliches Löschen von Dateien ist wahrscheinlich, da SFTP Move / Delete nicht unterstützt wird."
					Case  106 ' tel1
						Return "Telefon (Geschäft)"
					Case  107 ' command_Details
						Return "Befehl : %1"
					Case  108 ' invalidTel_WithDetails
						Return "Ungültige Telefonnummer Nr. %1"
					Case  109 ' tel2
						Return "Telefon (privat)"
					Case  110 ' invalid_Contract_Terms
						Return "Ungültige Vertragsbedingungen: Die Rechnung muss monatlich versandt werden."
					Case  111 ' invalid_Verb_WithDetails
						Return "Unerwartete Anfrage: verb = <%1> - (0=post,1=get,2=fordersession)"
					Case  112 ' invalidPostalCode_WithDetails
						Return "Ungültige Postleitzahl Nr. %1"
					Case  113 ' invalidEmail_WithDetails
						Return "Ungültige E-Mail-Adresse Nr. %1"
					Case  114 ' invalidFax_WithDetails
						Return "Ungültige Fax-Nummer Nr. %1"
					Case  115 ' invalidRoleName_WithDetails
						Return "Ungültiger Rollenname: %1"
					Case  116 ' invalidDateOfBirth
						Return "Ungültiges Geburtsdatum."
					Case  117 ' fax1
						Return "Telefax (Geschäft)"
					Case  118 ' url
						Return "Webseite"
					Case  119 ' CanSFTPMove_Description
						' Long entries are joined with & across continued lines. Each vbCrLf &
						' vbCrLf pair leaves a blank line between paragraphs, and a doubled quote
						' inside a literal yields one quote character in the result.
						Return "Das Versetzen (oder Löschen) von Quelldateien wird unter SFTP nicht unterstützt." & vbCrLf & vbCrLf & _
		"Intellicept umgeht diese Einschränkung, indem nach der Übertragung auf die Quellseite einfach eine Datei mit der Endung '_moved' erstellt wird, die der verschobenen Datei entspricht." & vbCrLf & vbCrLf & _
		"Zum Beispiel: Sofern die Datei 'c:InvoiceAAA.pdf' auf einen SFTP-Endpunkt übermittelt wird, wird Intellicept nach Abschluss die Datei 'c:InvoiceAAA.pdf_moved' schreiben." & vbCrLf & vbCrLf & _
		"Das Problem besteht darin, dass der ursprüngliche Quellname - in diesem Beispiel 'InvoiceAAA.pdf' - verloren geht und daher das Ziel ist, dass Dateien so oft wie gewünscht mit demselben Namen an diesen Ort abgelegt werden können, da sie erfolgreich erstellt wurden (wenn dies der Fall ist) das _moved-Gegenstück aus den vorherigen 'Postings' wird vor jedem neuen Posting gelöscht." & vbCrLf & vbCrLf & _
		"Wenn Daten innerhalb von Intellicept anderweitig verarbeitet oder versehentlich auf Disketten abgelegt oder in anderen Skripten verwendet werden, besteht die Möglichkeit, dass die beabsichtigte Originaldatei (""InvoiceAAA.pdf'), für die Übertragung ausgewählt wurde, wurde aktualisiert, und da Intellicept nur 'protokolliert', dass die Übertragung (#n) erfolgreich war und die Datei als 'verarbeitet' gekennzeichnet ist, wird Intellicept diese nicht mehr 'InvoiceAAA.pdf'-Datei übertragen." & vbCrLf & vbCrLf & _
		"Dieses Verhalten kann natürlich durch Aktualisierung des Dateidatums auf 'jetzt' bekämpft werden, wenn die Datei nach der Übertragung verschoben wird." & vbCrLf & vbCrLf & _
		"Die meisten Protokolle bieten eine Möglichkeit, eine einfache Verschiebung durchzuführen. In diesen Fällen würde das erwartete Verhalten der obigen Datei ('InvoiceAAA.pdf') dazu führen, dass die Datei einfach erkannt, übertragen wird, verschoben wird oder danach ein Teil der Nutzlast einer höheren Ebene ist (z.B. 'X bearbeitete Dateien zu Y übertragen', Batchmodus seit createmove verwendet wird ein atomarer Befehl)." & vbCrLf & vbCrLf & _
		"Hier unter SFTP funktioniert das nicht."
					' %1 sits inside literal angle brackets, so whatever replaces it appears
					' between < and > in the final message.
					Case  120 ' invalidRequestSource_WithDetails
						Return "Anfragequelle fehlgeschlagen. 'source' <%1> konnte nicht bestimmt werden."
					Case  121 ' checkContainer
						Return "Prüfung der Containergröße."
					Case  122 ' outstanding
						Return "Unbezahlt"
					Case  123 ' extractcontainer
						Return "Container wird entpackt"
					Case  124 ' Data_Tabulary_Description
						' This entry embeds <b> and <i> tags and two sample records as plain text.
						' The tags pass through unchanged, so how they look depends on where the
						' caller displays the string.
						Return "<b>Daten (Tabulare)</b> sind Tabellensätzen extrahierte Daten wie folgt aussehen:" _
				& vbCrLf & vbCrLf & _
				"<i>Rechnungssatz:</i> 1Z022802NO0888507A;20/5/08;DAK Germany;20/5/08;UPS Standard;Example Transport GmbH, Jane Doe;;D - GLADBECK;45966;SAMPLE ST 1;;146,2.--;" _
				& vbCrLf & "<i>Lieferschein:</i> 1Z022802NW0905576T;5/19/2008;;5/19/2008;;MR JOHN DOE;;D - NURNBERG;90407;MUSTERSTR. 1;RG 475899;105,35.--;" _
				& vbCrLf & vbCrLf & _
				"Die Formatierung dieser Daten ist wie folgt: beide Formate haben zuerst einen eindeutigen Text <b>|</b> oder 2 un-eindeutigere Charaktere <b>-</b>, die der analysierende Rechner allein verwendet um herauszufinden, um welchen Typ es sich handelt. Zweitens haben sie eine Reihe von semikolonseparierten Datenfeldern. Daher ist ein Inhaltsfilter, der bestimmten Inhalt des zweiten Datenfeldes akzeptiert, eine sichere Methode um beide Formate zu identifizieren." & vbCrLf & vbCrLf & _
				"Die (""tabulare) Extraktionsmethode wird automatisch auf die folgenden Inhaltstypen angewandt, sobald der Inhaltsfilter 'intellicept.internal; ShipperControl' <b> kein </b> Typ: <b> MIME Typen </b>: text/rsims-invoice ,text/rsims-delnote <b>Dateinamensmuster für Glob</b>: *.INV; *.DEL; *.ASC; *.asc; *.inv; *.del; *.asc.*;" & _
				"*.inv.*;*.del.*; Eine derartige Filterung kann auch auf Metadatenbasis erfolgen, zum Beispiel auf Dateiname, MIME-Typ, Dateigröße, Dateierstellungs-/-modifikationsdatum sowie beliebige Metadata-Daten, die als Ergebnis einer erfolgreichen Transformation hinzugefügt werden oder von Skripten durch Benutzerskriptanweisungen gesetzt wurden." & vbCrLf & vbCrLf & _
				"Um Tabulardaten zu verarbeiten, dafür gibt es keine vordefinierten Typen, muss ein benutzerdefinierter Inhaltstyp erstellt werden. Die Rechtsabteilung untersagt die Verteilung von tabellarischen Informationen ohne ordnungsgemäße Forderung, dass die erforderlichen<b> Felder </b> definiert und eingeschlossen werden." & vbCrLf & vbCrLf & _
				"Ein Beispiel kann unter <b>Filter->Inhalt</b> im Konfigurationsmodul gefunden werden. Inhaltstyp: tabellarisch, Untertyp: DOE.ausgelierter Tabulartyp, Feldeigenschaft: Beginn Feld 1,End Feld 11, Semikolon separiert, enthält:<b>UPS</b> in Feld 2 und Feld 5, wobei die Kopfzeile definiert ist als:Rechnungen:" & vbCrLf _
				& "Rechnungnr;Rechnungdatum;Kundennr;iNNr.;AbschnittNr;ErstellDatum;Fakturaart;KennungEmpfänger;KostenStelle;" _
				& "KennungVerursachungsstelle;Land;Postleitzahl;Empfängerort;Absenderort;Bedingung;Skontosatz;" _
				& "Skontodatum;Skontobetrag;Rechnungsbetrag MwSt;Mehrwertsteuersatz;Mehrwertsteuerbetrag;" _
				& "Endbetrag;Neuer Kontostand?"
					Case  125 ' Err_Read_Filter_PDF_Rule01
						' This message carries two placeholders, %1 and %2, plus a literal <br>
						' tag. The Dutch and English entries for code 125 keep the same two
						' tokens.
						Return "Lesefehler in Filterregel <%1>: Die Datei '%2' kann nicht ausgewertet werden.<br>Ist sie womöglich beschädigt ?"
					Case  126 ' invalidCity_WithDetails
						Return "Ungültiger Ort Nr. %1"
					Case  127 ' invalidDate
						Return "Ungültiges Datum."
					Case  128 ' invalidNumber_WithDetails
						Return "Ungültige Zahl"
					Case  129 ' Tabel_Server_Scripts
						Return "Server Scripte"
					Case  130 ' sndMailSubjectWillBeGenerated
						Return "Betrefftext wird generiert"
					Case  131 ' fromID
						Return "[Von ID]"
					Case  132 ' toID
						Return "[An ID]"
					Case  133 ' invalidMail_WithDetails
						Return "Ungültige E-Mail-Adresse Nr. %1"
					Case  134 ' invalidCompanyVATNr_WithDetails
						Return "Ungültige Umsatzsteuer ID"
					Case  135 ' invalid_MailType_WithDetails
						Return "Ungültiger E-Mail-Typ: <%1> beachten: 0=Empfangen,1=Senden."
				End Select
			' Dutch block, used only for the exact id 1043. It lists the same codes, 101 to 135,
			' as the German block, so a code missing here would return the fallback, not English
			' text.
			Case 1043  'NL####################################################################################
				Select Case a_nStr
					Case  101 ' charge
						Return "Kosten"
					Case  102 ' invalidMobile_WithDetails
						Return "Ongeldig Mobielnummer Nr. %1"
					Case  103 ' defaultDescription
						Return "Geen beschrijving beschikbaar!"
					Case  104 ' email
						Return "E-mail"
					Case  105 ' canSFTPMoveError_Context
						Return "Onbedoeld verwijderen van bestanden is waarschijnlijk omdat SFTP verplaatsen / verwijderen niet ondersteund."
					Case  106 ' tel1
						Return "Telefoon (Zaak)"
					Case  107 ' command_Details
						Return "Commando: %1"
					Case  108 ' invalidTel_WithDetails
						Return "Ongeldig Telefoonnummer Nr. %1"
					Case  109 ' tel2
						Return "Telefoon (Thuis)"
					Case  110 ' invalid_Contract_Terms
						Return "Ongeldige contract voorwaarden: facturen moeten maandelijks worden verzonden."
					Case  111 ' invalid_Verb_WithDetails
						Return "Onverwachte verzoek: werkwoord = <%1> - (0=post,1=get,2=startsession)"
					Case  112 ' invalidPostalCode_WithDetails
						Return "Ongeldige postcode. Nr. %1"
					Case  113 ' invalidEmail_WithDetails
						Return "Ongeldig e-mail adres. Nr. %1"
					Case  114 ' invalidFax_WithDetails
						Return "Ongeldig Fax nummer. Nr. %1"
					Case  115 ' invalidRoleName_WithDetails
						Return "Ongeldige rolnaam: %1"
					Case  116 ' invalidDateOfBirth
						Return "Ongeldige geboortedatum."
					Case  117 ' fax1
						Return "Fax nummer (Zaak)"
					Case  118 ' url
						Return "Web site"
					Case  119 ' CanSFTPMove_Description
						Return "Met SFTP ondersteunt Intellicept niet het verplaatsen (of het overdragen en sluiten) van bestanden op de bron." & vbCrLf & vbCrLf & _
							"Intellicept omzeilt deze beperking door eenvoudig: na de overdracht wordt aan de bronzijde automatisch een bestand weggeschreven met de uitbreiding '_moved' mbt: het corresponderende verplaatste bestand." & vbCrLf & vbCrLf & _
							"BV: Op het moment dat een bestand 'c:\InvoiceAAA.pdf' naar een SFTP eindpunt wordt overgedragen, zal Intellicept het bestand 'c:\InvoiceAAA.pdf_moved' wegschrijven." & vbCrLf & vbCrLf & _
							"Het probleem is dat: de originele 'Source NaAm""-'InvoiceAAA.pdf' - verloren is en het Z.s aangeeft dat wanneer de bestanden onder de zelfde naam zijn geplaatst en het succesvol verplaatst is, het _moved bestand weggehaald wordt voordat de volgende uitgevoerd wordt." & vbCrLf & vbCrLf & _
							"Wanneer de data binnen Intellicept is verwerkt of onopzettelijk naar een medium is teruggeschreven of gebruikt in een script dan is de kans groot dat het originele bestand bv 'InvoiceAAA.pdf' waarvoor wordt gekozen om dit over te dragen, is bijgewerkt. Aangezien Intellicept alleen geregistreerd dat een overdracht succesvol was en het bestand markeerd als verwerkt, dan zal Intellicept de nieuwere 'InvoiceAAA.pdf' niet overdragen." & vbCrLf & vbCrLf & _
							"Dit gedrag kan uiteraard worden tegengegaan door het bijwerken van de tijdstempel naar 'Nu' wanneer een bestand dient te worden verplaatst." & vbCrLf & vbCrLf & _
							"De meerderheid van protocollen bieden een mogelijkheid om een eenvous verplaatsing uit te voeren en in die gevallen is het verwachte gedrag van het bestand in de hierboven beschreven situatie dat het bestand gewoon wordt opgepikt, verplaatst en overgedragen of als onderdeel van een hoger opgezette workflow will worden overgedragen (BV: X behandelde bestanden naar Y uploaden, Batchmode sinds createmove een atomische opdracht is)." & vbCrLf & vbCrLf & _
							"Helaas wordt dit dus (nog) niet ondersteund binnen SFTP."
					Case  120 ' invalidRequestSource_WithDetails
						Return "Het authenticeren van de bron van het verzoek is mislukt. De 'source' <%1> kon niet worden bepaald."
					Case  121 ' checkContainer
						Return "Het container volume wordt gecontroleerd."
					Case  122 ' outstanding
						Return "Uitstaande Betalingen"
					Case  123 ' extractcontainer
						Return "Container uitgepakt."
					Case  124 ' Data_Tabulary_Description
						Return "Deze <b>'Data (Tabular'</b> extractie leest een tabel met data samengesteld uit 'records' in de volgende vorm:" _
							& vbCrLf & vbCrLf & _
							"<i>invoice record:</i> 1Z022802NO0888507A;20/5/08;DAK Germany;20/5/08;UPS Standard;Example Transport GmbH, Jane Doe;;D - GLADBECK;45966;SAMPLE ST 1;;146,2.--;" _
							& vbCrLf & "<i>delivery record:</i> 1Z022802NW0905576T;5/19/2008;;5/19/2008;;MR JOHN DOE;;D - NURNBERG;90407;MUSTERSTR. 1;RG 475899;105,35.--;" _
							& vbCrLf & vbCrLf & _
							"The formatting of these records is follows: both have either a unique text <b>|</b> or 2 less unique characters <b>-</b>, used solely by the invoking computer to find out which record type it is dealing with, but then also proceed with a number of semi-colon separated fields. Hence, a content filter accepting specific content in the second field is a safe way to identify both formats." & vbCrLf & vbCrLf & _
							"The extractor is automatically installed with the following content types (provided the content filter 'intellicept.internal; ShipperControl' specifies each as being <b> not </b> of a type) : content types <b>Mime</b> types: text/rsims-invoice, text/rsims-delnote , filename <b>Glob</b> patterns: *.INV; *.DEL; *.ASC; *.asc; *.inv; *.del; *.asc.*; *.inv.*; *.del.*;" & vbCrLf & vbCrLf & _
							"Such filters can also be based on the content metadata, such as filename, MIME type, file size, file creation/modification date as well as any metadata additional acquired as a result of a previous successful transformation and metadata set dynamically by scripts through user part instructions." & vbCrLf & vbCrLf & _
							"As there are no standard types to specify tabular extraction content types for, the user must create a custom content type. As distributing tabular information without consent is a legal violation, it is forced upon the user to define<b> fields </b> and include them in a tabular definition." & vbCrLf & vbCrLf & _
							"An example of this can be found under Filter->Content in the configuration module. Content type tabular, sub-type TEAM.GROUPED Tabular type, field attribute:starting field:1,ending field:11,semicolumn separated, containing:<b>UPS</b> in field 2 and field 5, enclosing as header:" & vbCrLf & _
							"Invoices:" & vbCrLf & _
							"InvoiceNo;INVOICEDATE;CusNo;iNNr.;Abschnitt Nr;ErstellDatum;FAKTURAART;KennungEmpfänger;KOSTENSTELLE;KENNUNGVERURSACHUNGSSTELLE;LAND;POSTLEITZAHL;Empfängerort;Absenderort;BEDINGUNG;SKONTOSATZ;SKONTODATUM;SKONTOBETRAG;RECHNUNGSBETRAG MWST;MWST SATZ;MWST BETRAG;ENDBETRAG;NEUER KONTOSTAND?"
					Case  125 ' Err_Read_Filter_PDF_Rule01
						Return "Invoer-fout in filter-regel <%1>: Het bestand '%2' kan niet worden verwerkt.<br>Is het beschadigd?"
					Case  126 ' invalidCity_WithDetails
						Return "Ongeldig Plaats nummer. Nr. %1"
					Case  127 ' invalidDate
						Return "Invalid date."
					Case  128 ' invalidNumber_WithDetails
						Return "Ongeldig nummer"
					Case  129 ' Tabel_Server_Scripts
						Return "Server Scripts"
					Case  130 ' sndMailSubjectWillBeGenerated
						Return "Onderwerp wordt gegenereerd"
					Case  131 ' fromID
						Return "[Van ID]"
					Case  132 ' toID
						Return "[Aan ID]"
					Case  133 ' invalidMail_WithDetails
						Return "Ongldig e-mail adres. Nr. %1"
					Case  134 ' invalidCompanyVATNr_WithDetails
						Return "Ongeldig 'VAT nummer'"
					Case  135 ' invalid_MailType_WithDetails
						Return "Ongeldig e-mail Type: %1 . Let op : 0 = Inkomend,1 = Uitgaand."
				End Select
			' Case Else makes English the answer for every id other than 1031 and 1043. That
			' includes the 1033 that GetLcId stores on failure and any odd number read from a
			' numeric registry text.
			Case Else 'EN#####################################################################################
				Select Case a_nStr
					Case  101 ' charge
						Return "Charge"
					Case  102 ' invalidMobile_WithDetails
						Return "Invalid mobile number No. %1"
					Case  103 ' defaultDescription
						Return "No description available!"
					Case  104 ' email
						Return "E-mail"
					Case  105 ' canSFTPMoveError_Context
						Return "Accidental deletion of files is likely since SFTP Move / Delete is not supported."
					Case  106 ' tel1
						Return "Telephone (Office)"
					Case  107 ' command_Details
						Return "Command: %1"
					Case  108 ' invalidTel_WithDetails
						Return "Invalid telephone number No. %1"
					Case  109 ' tel2
						Return "Telephone (Home)"
					Case  110 ' invalid_Contract_Terms
						Return "Invalid contract terms : invoices must be sent monthly."
					Case  111 ' invalid_Verb_WithDetails
						Return "Unexpected request : verb = <%1> - (0= post,1=get,2=startsession)"
					Case  112 ' invalidPostalCode_WithDetails
						Return "Invalid Postal code No. %1"
					Case  113 ' invalidEmail_WithDetails
						Return "Invalid e-mail address No. %1"
					Case  114 ' invalidFax_WithDetails
						Return "Invalid fax number No. %1"
					Case  115 ' invalidRoleName_WithDetails
						Return "Invalid rolename : %1"
					Case  116 ' invalidDateOfBirth
						Return "Invalid date of birth."
					Case  117 ' fax1
						Return "Telefax (Office)"
					Case  118 ' url
						Return "Web site"
					Case  119 ' CanSFTPMove_Description
						Return "SFTP does not support moving (or overload deleting) source files." & vbCrLf & vbCrLf & _
							"Intellicept works around this limitation by simply writing a file with extension '_moved' using the source name , corresponding to the moved file, on the source side. " & vbCrLf & vbCrLf & _
							"For example, in case a file 'c:\InvoiceAAA.pdf' is posted to a SFTP endpoint, Intellicept will write the file 'c:\InvoiceAAA.pdf_moved' upon completion. " & vbCrLf & vbCrLf & _
							"The problem here is that in this case the original source name - 'InvoiceAAA.pdf' - is lost and the intent is that files can be dropped under the same name as often as desired since they posted as successful, if so the _moved counter part will be removed in the next post." & vbCrLf & vbCrLf & _
							"In case data is re-written inside Intellicept or innocently onto disk or used in other scripts there is a chance the intended original 'd'InvoiceAAA.pdf' which was selected for transmission has been updated and becasue intellicept only records that the transmission was succesful and has marked the file as being processed, Intellicept will not transmit this 'obviously newer' 'InvoiceAAA.pdf'." & vbCrLf & vbCrLf & _
							"Such behaviour of course can be counteracted by updating the file date to 'now' when the file is moved." & vbCrLf & vbCrLf & _
							"The majority of protocols provide a way to perform a simple move and in those cases the intended behaviour of a file in the example above ('InvoiceAAA.pdf') is for the file to be detected, trasnmitted, moved or become part of an higher level payload. (E.g. 'X processed files to Y', batch mode since the createmove is an atomic command." & vbCrLf & vbCrLf & _
							"Obviously here under SFTP we cannot do this."
					Case  120 ' invalidRequestSource_WithDetails
						Return "Failed to authenticate request source. Source <%1> cannot be determined."
					Case  121 ' checkContainer
						Return "The container volume is checked."
					Case  122 ' outstanding
						Return "Outstanding Payments"
					Case  123 ' extractcontainer
						Return "Container unpacked."
					Case  124 ' Data_Tabulary_Description
						Return "This <b>'Data (Tabular'</b> extraction reads a table of data composed of 'records' in the following form: " _
							& vbCrLf & vbCrLf & _
							"<i>invoice record:</i> 1Z022802NO0888507A;20/5/08;DAK Germany;20/5/08;UPS Standard;Example Transport GmbH, Jane Doe;;D - GLADBECK;45966;SAMPLE ST 1;;146,2.--;" _
							& vbCrLf & "<i>delivery record:</i> 1Z022802NW0905576T;5/19/2008;;5/19/2008;;MR JOHN DOE;;D - NURNBERG;90407;MUSTERSTR. 1;RG 475899;105,35.--;" _
							& vbCrLf & vbCrLf & _
							"The formatting of these records is follows: both have either a unique text <b>|</b> or 2 less unique characters <b>-</b>, used solely by the invoking computer to find out which record type it is dealing with, but then also proceed with a number of semi-colon separated fields. Hence, a content filter accepting specific content in the second field is a safe way to identify both formats." & vbCrLf & vbCrLf & _
							"The extractor is automatically installed with the following content types (provided the content filter 'intellicept.internal; ShipperControl' specifies each as being <b> not </b> of a type) : content types <b>Mime</b> types: text/rsims-invoice, text/rsims-delnote , filename <b>Glob</b> patterns: *.INV; *.DEL; *.ASC; *.asc; *.inv; *.del; *.asc.*; *.inv.*; *.del.*;" & vbCrLf & vbCrLf & _
							"Such filters can also be based on the content metadata, such as filename, MIME type, file size, file creation/modification date as well as any metadata additional acquired as a result of a previous successful transformation and metadata set dynamically by scripts through user part instructions." & vbCrLf & vbCrLf & _
							"As there are no standard types to specify tabular extraction content types for, the user must create a custom content type. As distributing tabular information without consent is a legal violation, it is forced upon the user to define<b> fields </b> and include them in a tabular definition." & vbCrLf & vbCrLf & _
							"An example of this can be found under Filter->Content in the configuration module. Content type tabular, sub-type TEAM.GROUPED Tabular type, field attribute:starting field:1,ending field:11,semicolumn separated, containing:<b>UPS</b> in field 2 and field 5, enclosing as header:" & vbCrLf & _
							"Invoices:" & vbCrLf & _
							"InvoiceNo;INVOICEDATE;CusNo;iNNr.;Abschnitt Nr;ErstellDatum;FAKTURAART;KennungEmpfänger;KOSTENSTELLE;KENNUNGVERURSACHUNGSSTELLE;LAND;POSTLEITZAHL;Empfängerort;Absenderort;BEDINGUNG;SKONTOSATZ;SKONTODATUM;SKONTOBETRAG;RECHNUNGSBETRAG MWST;MWST SATZ;MWST BETRAG;ENDBETRAG;NEUER KONTOSTAND?"
					Case  125 ' Err_Read_Filter_PDF_Rule01
						' Same two-placeholder form as entry 125 in the other blocks, so a
						' caller's replacement of %1 and %2 works whichever language was picked.
						Return "Read Error in filter rule <%1>: File '%2' cannot be evaluated.<br>Is it corrupted ?"
					Case  126 ' invalidCity_WithDetails
						Return "Invalid City No. %1"
					Case  127 ' invalidDate
						Return "Invalid date."
					Case  128 ' invalidNumber_WithDetails
						Return "Invalid number"
					Case  129 ' Tabel_Server_Scripts
						Return "Server Scripting"
					Case  130 ' sndMailSubjectWillBeGenerated
						Return "Subject will be generated"
					Case  131 ' fromID
						Return "[From ID]"
					Case  132 ' toID
						Return "[To ID]"
					Case  133 ' invalidMail_WithDetails
						Return "Invalid email address No. %1"
					Case  134 ' invalidCompanyVATNr_WithDetails
						Return "Invalid VAT number"
					Case  135 ' invalid_MailType_WithDetails
						Return "Invalid email Type: <%1> note : 0 = Incoming,1 = Outgoing"
				End Select
		End Select
		' Reached for any message code outside 101 to 135, whichever block was chosen, because no
		' inner Select returns on a miss. a_sValue comes back unchanged, so passing Nothing as the
		' fallback yields Nothing for an unknown code.
		Return a_sValue

	End Function

End Module
