' Stand-in for the dictionary table library (outside code that can't be had): string tables read
' from an XML file, with System.Data's DataSet doing the work.
Imports System.Data
Imports System.IO

Namespace IXRIRIO.TurboDataSet

    Public Class CTurboDataSet
        Private m_DataSet As New DataSet

        Public Sub readXml(ByVal a_FileName As String)
            Using stream As FileStream = File.OpenRead(a_FileName)
                m_DataSet.ReadXml(stream)
            End Using
        End Sub

        ''' <summary>Nothing when the file holds no table of that name.</summary>
        Public Function getTable(ByVal a_Name As String) As CTurboDataTable
            If Not m_DataSet.Tables.Contains(a_Name) Then Return Nothing
            Return New CTurboDataTable(m_DataSet.Tables(a_Name))
        End Function
    End Class

    Public Class CTurboDataTable
        Private m_Table As DataTable

        Public Sub New()
            m_Table = New DataTable
        End Sub

        Friend Sub New(ByVal a_Table As DataTable)
            m_Table = a_Table
        End Sub

        Public Sub addColumn(ByVal a_Name As String)
            m_Table.Columns.Add(a_Name, GetType(String))
        End Sub

        Public Sub addRow(ByVal a_Row As String())
            m_Table.Rows.Add(a_Row)
        End Sub

        ''' <summary>Index of the first row whose cell in the column equals the value, else -1.</summary>
        Public Function findRowIndex(ByVal a_Column As Integer, ByVal a_Value As String) As Integer
            For i As Integer = 0 To m_Table.Rows.Count - 1
                If CStr(m_Table.Rows(i)(a_Column)) = a_Value Then Return i
            Next
            Return -1
        End Function

        Public Function indexOfColumn(ByVal a_Name As String) As Integer
            Return m_Table.Columns.IndexOf(a_Name)
        End Function

        Public Function getItem(ByVal a_Column As String, ByVal a_Row As Integer) As String
            Return CStr(m_Table.Rows(a_Row)(a_Column))
        End Function

        Public Function getRowCount() As Integer
            Return m_Table.Rows.Count
        End Function

        Public Function getRow(ByVal a_Row As Integer) As String()
            Return Array.ConvertAll(m_Table.Rows(a_Row).ItemArray, Function(cell) CStr(cell))
        End Function
    End Class

End Namespace
