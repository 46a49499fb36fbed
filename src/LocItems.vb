'**********************************************************************
' Class LocTldItem
'**********************************************************************
Public Class LocTldItem
    ''' <summary>
    ''' Name as supplied, which may begin with a dot such as ".de"; the getter returns it unchanged,
    ''' and the dot is stripped only in the shared country map.
    ''' </summary>
    Private s_Name As String
    Private s_Ident As String
    Private i_ImageIndex As Integer

    '--- Name --------------------------------------------------------------------
    Public Function GetName() As String
        GetName = s_Name
    End Function
    '- Ident ---------------------------------------------------------------------
    Public Function GetIdent() As String
        GetIdent = s_Ident
    End Function
    '- ImageIndex ----------------------------------------------------------------
    Public Function GetImageIndex() As Integer
        GetImageIndex = i_ImageIndex
    End Function
    '- Constructor --------------------------------------------------------------
    Public Sub New(ByVal is_Name As String, ByVal is_Ident As String, ByVal ii_ImageIndex As Integer)
        s_Name = is_Name
        s_Ident = is_Ident
        i_ImageIndex = ii_ImageIndex
        'Build static hash table for country -> tld mapping
        If Not [Global].hs2s_Country2Tld.ContainsKey(is_Ident) Then
            ' The pattern ^\. removes at most one leading dot, so ".de" is stored as "de". If the
            ' ident is already present, the first item's value stays and this one is not written.
            [Global].hs2s_Country2Tld.Add(is_Ident, System.Text.RegularExpressions.Regex.Replace(is_Name, "^\.", ""))
        End If
    End Sub
End Class
'**********************************************************************
' Class LocEngineItem
'**********************************************************************
Public Class LocEngineItem
    Private s_Name As String
    ''' <summary>
    ''' Holds the ident of the matching TLD item, not the TLD name itself.
    ''' </summary>
    Private s_Country As String
    Private i_CountryIndex As Integer
    ''' <summary>
    ''' DateTime is a value type, so this field is a copy. Later changes to the caller's ByRef
    ''' variable do not reach it.
    ''' </summary>
    Private O_DTLastUpdate As DateTime

    '- Name -------------------------------------------------------------------
    Public Function GetName() As String
        GetName = s_Name
    End Function
    '- Country ----------------------------------------------------------------
    Public Function GetCountry() As String
        GetCountry = s_Country
    End Function
    '- CountryIndex -----------------------------------------------------------
    Public Function GetCountryIndex() As Integer
        GetCountryIndex = i_CountryIndex
    End Function
    '- LastUpdate -----------------------------------------------------------
    Public Function GetLastUpdate() As DateTime
        GetLastUpdate = O_DTLastUpdate
    End Function
    '----------------------------------------------------------------------
    ' set values
    '----------------------------------------------------------------------
    Public Sub New(ByVal is_EngineName As String, ByVal is_TldName As String, ByRef iO_DTLastUpdate As DateTime)
        s_Name = is_EngineName
        ' The key is built by prefixing a dot, so is_TldName is expected without one; for example
        ' "de" looks up ".de". That entry must already be registered before an engine item is
        ' created.
        s_Country = [Global].hs2O_Tld.Item("." & is_TldName).GetIdent()
        O_DTLastUpdate = iO_DTLastUpdate
        ' Uses the same key as the country lookup, so the ident and image index come from one TLD
        ' entry.
        i_CountryIndex = [Global].hs2O_Tld.Item("." & is_TldName).GetImageIndex()
    End Sub
End Class
'**********************************************************************
' Class LocNone
'**********************************************************************
Public Class LocNone
End Class
