''' <summary>
''' Holds a fixed table of interface texts keyed by numeric id, each entry an array of three
''' translations in the order German, English, French. GetLngString looks the id up and picks the
''' column from cPers.LanguageID: 2 selects index 1, 4 selects index 2, and every other value,
''' including 0 and 1, selects the German text at index 0. An id missing from the table returns
''' oDefault passed through ConvertToString, so Nothing or DBNull give "". A new entry needs all
''' three translations, since the column is read without a length check.
''' </summary>
Public Class cLanguage

    ''' <summary>
    ''' Texts by id: German, English, French.
    ''' </summary>
    Private Shared ReadOnly oTexts As New Dictionary(Of Integer, String()) From {
        {163, {"Information", "Information", "Information"}},
        {234, {"aktiv", "active", "actif"}},
        {235, {"inaktiv", "inactive", "inactif"}},
        {1565, {"Einstellungen", "Settings", "Paramètres"}},
        {2482, {"Info", "About", "À propos"}},
        {5399, {"Beenden", "Exit", "Quitter"}},
        {5406, {"Version", "Version", "Version"}},
        {5450, {"Anrufmonitor", "Call monitor", "Moniteur d'appels"}},
        {5451, {"Fehlerbericht", "Error report", "Rapport d'erreurs"}},
        {5452, {"Detailbericht", "Detailed report", "Rapport détaillé"}},
        {5500, {"Nebenstelle", "Extension", "Poste"}},
        {5501, {"<unbekannt>", "<unknown>", "<inconnu>"}},
        {5502, {"TAPI wird initialisiert...", "Initializing TAPI...", "Initialisation de TAPI..."}},
        {5503, {"TAPI-Line erfolgreich initialisiert.", "TAPI line initialized successfully.", "Ligne TAPI initialisée avec succès."}},
        {5504, {"TAPI-Line nicht initialisiert.", "TAPI line not initialized.", "Ligne TAPI non initialisée."}},
        {5507, {"selnoTor TAPI wirklich beenden?" & vbNewLine & vbNewLine & "Anrufe werden dann nicht mehr protokolliert.", "Really quit selnoTor TAPI?" & vbNewLine & vbNewLine & "Calls will no longer be logged.", "Voulez-vous vraiment quitter selnoTor TAPI ?" & vbNewLine & vbNewLine & "Les appels ne seront plus enregistrés."}},
        {5508, {"TAPI beenden", "Quit TAPI", "Quitter TAPI"}},
        {5518, {"Intern", "Internal", "Interne"}},
        {5519, {"Extern", "External", "Externe"}}
    }

    ''' <summary>
    ''' Returns the text of iID in the language of cPers.LanguageID (0 and 1 German, 2 English,
    ''' 4 French); an unknown id gives "".
    ''' </summary>
    Public Shared Function GetLngString(ByVal iID As Integer, ByVal oDefault As Object) As String
        Dim sTexts() As String = Nothing
        If Not oTexts.TryGetValue(iID, sTexts) Then Return cDefaultFunctions.ConvertToString(oDefault)
        Select Case cPers.LanguageID
            Case 2
                Return sTexts(1)
            Case 4
                Return sTexts(2)
            Case Else
                Return sTexts(0)
        End Select
    End Function

End Class
