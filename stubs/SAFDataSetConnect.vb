' Stands in for the host application's data: a connection over a DataSet, read from an XML file in
' which each element name is a table and column types are inferred from the values. Linked field
' names such as WRPerson.EREmployee.IdentityCode are plain column names here: the host resolves those
' links, this stand-in keeps the values as stored.
' The user's options are rows (UserID, Section, Key, Value) of the table SAFOptions.
Imports System.Text.RegularExpressions

Namespace Mellaria.SAF.SAFTypeLibNET
    Public Class SAFDataSetConnect
        Implements ISAFConnect, ISAFApplication

        Private ReadOnly data As DataSet
        Private ReadOnly user As Integer

        Public Sub New(ByVal Data As DataSet, ByVal UserID As Integer)
            Me.data = Data
            user = UserID
        End Sub

        Public Sub New(ByVal FileName As String, ByVal UserID As Integer)
            Me.New(New DataSet, UserID)
            data.ReadXml(FileName, XmlReadMode.InferTypedSchema)
        End Sub

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return user
            End Get
        End Property

        Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
            Get
                Return Me
            End Get
        End Property

        Public Function GetOption(ByVal UserID As Integer, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Object, Optional ByVal Reserved As Object = Nothing) As Object Implements ISAFConnect.GetOption
            If data.Tables.Contains("SAFOptions") Then
                For Each row As DataRow In data.Tables("SAFOptions").Rows
                    If CStr(row("UserID")) = CStr(UserID) AndAlso CStr(row("Section")) = Section AndAlso CStr(row("Key")) = Key Then Return row("Value")
                Next
            End If
            Return DefaultValue
        End Function

        ''' <summary>Name is a table, or SQL text "SELECT columns FROM table WHERE condition".</summary>
        Public Function InitObject(ByVal Name As String, ByVal Fields As String, ByVal Filter As String, ByVal Order As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFApplication.InitObject
            Dim query As Match = Regex.Match(Name, "^\s*SELECT\s.+?\sFROM\s+(\w+)\s+WHERE\s(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If query.Success Then
                Name = query.Groups(1).Value
                Filter = query.Groups(2).Value
            End If
            Return New SAFDataSetObject(Me, data.Tables(Name), Filter, Order)
        End Function
    End Class

    Friend Class SAFDataSetObject
        Implements ISAFObject

        Private ReadOnly connect As ISAFConnect
        Private ReadOnly table As DataTable
        Private ReadOnly rowFilter As String
        Private ReadOnly rows() As DataRow
        Private position As Integer

        Public Sub New(ByVal Connect As ISAFConnect, ByVal Table As DataTable, ByVal Filter As String, ByVal Order As String)
            Me.connect = Connect
            Me.table = Table
            rowFilter = Filter
            rows = Table.Select(Filter, Order)
        End Sub

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return connect
            End Get
        End Property

        Public Function Field(ByVal Name As String) As Object Implements ISAFObject.Field
            If EOF Then Return Nothing
            Dim value As Object = rows(position)(Name)
            Return If(IsDBNull(value), Nothing, value)
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return rows.Length
            End Get
        End Property

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            position = 0
        End Sub

        Public Sub NextRec() Implements ISAFObject.NextRec
            If Not EOF Then position += 1
        End Sub

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return position >= rows.Length
            End Get
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return table.TableName
            End Get
        End Property

        Public ReadOnly Property Filter As String Implements ISAFObject.Filter
            Get
                Return rowFilter
            End Get
        End Property
    End Class
End Namespace
