Imports System.IO

''' <summary>
''' One building-control submission: a DataSet read from the form's .xsd, holding one Details
''' record filled field by field and one Document record for each page added.
''' </summary>
Public Class SAPApplication
    Private ReadOnly m_objDataSet As New DataSet
    Private ReadOnly m_objDetails As DataRow
    Private ReadOnly m_objDocuments As DataTable

    Public Sub New(ByVal v_strStartupPath As String, ByVal v_strSchemaPath As String, ByVal v_strDetailsName As String, ByVal v_strDocumentName As String)
        m_objDataSet.ReadXmlSchema(v_strSchemaPath)
        m_objDetails = m_objDataSet.Tables(v_strDetailsName).NewRow()
        m_objDataSet.Tables(v_strDetailsName).Rows.Add(m_objDetails)
        m_objDocuments = m_objDataSet.Tables(v_strDocumentName)
    End Sub

    ''' <summary>The schema's file name.</summary>
    Public Property XML As String

    ''' <summary>The written file's name, without extension.</summary>
    Public Property XMLFileName As String

    ''' <summary>A field that the schema's Details record does not define throws.</summary>
    Default Public WriteOnly Property Item(ByVal v_strField As String) As String
        Set(ByVal value As String)
            m_objDetails(v_strField) = value
        End Set
    End Property

    ''' <summary>The name with every character but letters, digits, '.', '-' and '_' made '_'.</summary>
    Public Shared Function CheckDocumentName(ByVal v_strName As String) As String
        Dim l_chars() As Char = v_strName.ToCharArray()
        For i As Integer = 0 To l_chars.Length - 1
            If Not (Char.IsLetterOrDigit(l_chars(i)) OrElse "._-".IndexOf(l_chars(i)) >= 0) Then l_chars(i) = "_"c
        Next
        Return New String(l_chars)
    End Function

    ''' <summary>Adds a Document record for the file and returns its name.</summary>
    Public Function DocumentAdd(ByVal v_strFileName As String) As String
        Dim l_row As DataRow = m_objDocuments.NewRow()
        l_row("FileName") = v_strFileName
        m_objDocuments.Rows.Add(l_row)
        Return v_strFileName
    End Function

    ''' <summary>Sets a field of the file's Document record; an undefined field throws.</summary>
    Public WriteOnly Property DocumentDetails(ByVal v_strFileName As String, ByVal v_strKey As String) As String
        Set(ByVal value As String)
            For Each l_row As DataRow In m_objDocuments.Rows
                If CStr(l_row("FileName")) = v_strFileName Then l_row(v_strKey) = value
            Next
        End Set
    End Property

    ''' <summary>Writes the filled document as XMLFileName.xml into the folder.</summary>
    Public Sub WriteXML(ByVal v_strFolder As String)
        m_objDataSet.WriteXml(Path.Combine(v_strFolder, XMLFileName & ".xml"))
    End Sub
End Class
