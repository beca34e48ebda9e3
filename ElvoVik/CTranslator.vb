Imports IXRIRIO.TurboDataSet
Imports System.IO
Imports System.Resources
Imports System.Windows.Forms
''' <summary>
''' Holds one ID/Name table built from every registered dictionary file for one language. IDs come
''' from the first column of each file's _LANGUAGE table.
''' </summary>
Public Class CTranslator

  ' Declarations **************************************************************

  Private m_DtmContext As CDtmContext
  Private m_DictFiles As New ArrayList
  Private m_CtrlCollection As New ArrayList
  Private m_DictTable As CTurboDataTable

  ' Construction / Destruction ************************************************

  Public Sub New(ByVal a_DtmContext As CDtmContext, ByVal a_Dictionary As String, ByVal a_Language As String)

    m_DtmContext = a_DtmContext
    Me.AddDictionaryFile(a_Dictionary)
    LoadDictionary(a_Language)

  End Sub

  ' Methods *******************************************************************

  ''' <summary>Sets the required language</summary>
  ''' <param name="a_LanguageId"> Language id to set</param>
  ''' <remarks></remarks>
  ''' <history>
  ''' </history>
  Public Sub SetLanguage(ByVal a_LanguageId As Integer)

    ' LCID 1031 gives "deu", so files named <dictionary>_deu.xml are loaded.
    LoadDictionary(Me.Get3LetterIsoFromLCID(a_LanguageId))

  End Sub

  ''' <summary>Return translated entry into the actual language</summary>
  ''' <param name="a_key"> Diconatry key to translate</param>
  ''' <history>
  ''' </history>
  Public Function GetEntry(ByVal a_key As String) As String

    ' An unknown key shows an error message and returns an empty string instead of throwing.
    Dim oIdx As Integer = m_DictTable.findRowIndex(m_DictTable.indexOfColumn("ID"), a_key)

    If oIdx <> -1 Then
      Return m_DictTable.getItem("Name", oIdx)
    Else
      m_DtmContext.ShowMessage("Key """ & a_key & """ not found.", "Key not found", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
      Return String.Empty
    End If

  End Function

  ''' <summary>resolves in the given text all translation entries with the actual language</summary>
  ''' <param name="a_Text"> String in which to resolve the entries</param>
  ''' <history>
  ''' </history>
  Public Function ResolveTranslationEntries(ByVal a_Text As String) As String

    Dim oStr As String = a_Text
    Dim oEntry As String
    Dim oEntriesToResolve() As String = Me.GetEntriesToResolve(a_Text)

    ' Length is used as a Boolean here: zero means there are no placeholders.
    If oEntriesToResolve.Length Then
      For Each oEntry In oEntriesToResolve
        ' "AppPath" is reserved. It is replaced with the application path and never looked up in
        ' the dictionary.
        If oEntry = "AppPath" Then
          oStr = oStr.Replace("$(" & oEntry & ")", m_DtmContext.AppPath)
        Else
          ' Replace substitutes every occurrence at once. A repeated name finds nothing left on
          ' later passes, but GetEntry is still called for it.
          oStr = oStr.Replace("$(" & oEntry & ")", Me.GetEntry(oEntry))
        End If
      Next
    End If

    Return oStr

  End Function

  ''' <summary> Adds the dictionary file </summary>
  ''' <param name="a_Filename"> Path and filename of the dictionary file to load</param>
  ''' <history> 
  ''' </history>
  Private Sub AddDictionaryFile(ByVal a_Filename As String)

    m_DictFiles.Add(a_Filename)

  End Sub

  ''' <summary> Loads the given dictionary file in required language</summary>
  ''' <param name="a_language"> Language of the dictionary to get</param>
  ''' <history> 
  ''' </history>
  Private Sub LoadDictionary(ByVal a_language As String)

    Dim oDictFile As String
    Dim oDictPath As String
    Dim oDictDS As CTurboDataSet
    Dim olangTbl As CTurboDataTable

    ' add the columns containing language independent entries
    m_DictTable = New CTurboDataTable
    m_DictTable.addColumn("ID")
    m_DictTable.addColumn("Name")

    For Each oDictFile In m_DictFiles
      ' Dictionary "Texts" with language "eng" gives AppPath\XMLData\Texts_eng.xml.
      oDictPath = m_DtmContext.AppPath & "\XMLData\" & oDictFile & "_" & a_language & ".xml"
      oDictDS = New CTurboDataSet 'containing dict files for language 
      If System.IO.File.Exists(oDictPath) = True Then
        ' load the used dict file
        oDictDS.readXml(oDictPath)
        olangTbl = oDictDS.getTable("_LANGUAGE")
        If Not olangTbl Is Nothing Then
          For i As Integer = 0 To olangTbl.getRowCount - 1
            Dim row() As String
            row = olangTbl.getRow(i)
            ' The first occurrence of a key wins, whether across files or within one file. Later
            ' duplicates are reported and skipped.
            If m_DictTable.findRowIndex(0, row(0)) = -1 Then
              m_DictTable.addRow(row)
            Else
              Me.m_DtmContext.ShowMessage("Key """ & row(0) & """ does already exist!" & vbCrLf & "Unable to add Key """ & row(0) & """ from Dictionary File """ & oDictPath & """", "Key already exist", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End If
          Next
        Else
          m_DtmContext.ShowMessage("_LANGUAGE table not found in Dictionary file """ & oDictPath & """!", "Invalid Dictionary file", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End If
      Else
        ' A missing file is reported but not fatal, and the remaining files are still loaded.
        m_DtmContext.ShowMessage("Dictionary file """ & oDictPath & """ not found!", "File not found", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
      End If
    Next

  End Sub

  ''' <summary>resolves in the given text all translation entries with the actual language</summary>
  ''' <param name="a_Text"> string to resolve the entries</param>
  ''' <history>
  ''' </history>
  Private Function GetEntriesToResolve(ByVal a_Text As String) As String()

    Dim oArray() As String = New String() {}
    Dim oText As String = a_Text
    Dim oIdx As Integer

    ' Collects the name between each "$(" and the next ")". "Dir $(AppPath)\$(Lbl)" gives
    ' {"AppPath", "Lbl"}. Removing text through "$(" on each pass moves the search forward.
    While (oText.IndexOf("$(") <> -1)
      ReDim Preserve oArray(oArray.Length)
      oIdx = oText.IndexOf("$(")
      oText = oText.Remove(0, oIdx + 2)
      oArray(oArray.Length - 1) = oText.Substring(0, oText.IndexOf(")"c))
    End While

    Return oArray

  End Function

  ''' <summary> Central Function to implement a new language for adapter DTM2 </summary>
  ''' <param name="a_LCID"> LCID</param>
  ''' <history>
  ''' </history>
  Private Function Get3LetterIsoFromLCID(ByVal a_LCID As Integer) As String

    Dim oCulture As System.Globalization.CultureInfo
    oCulture = New System.Globalization.CultureInfo(a_LCID)

    Return oCulture.ThreeLetterISOLanguageName

  End Function

End Class
