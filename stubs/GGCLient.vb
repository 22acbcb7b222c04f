' Stand-in for the maker's GGCLient library: the client, its global object and the code translation.
' Clients, the client settings (ClientConfig) and the translations (FlexTranslater) are tables of
' the database behind the DSN GGClient; the photos go to the folder GPath\Photo.
' Text fields start empty (""), as the caller reads them (e.g. a new client's Name.Value.ToUpper).
Imports System.Data
Imports System.Globalization
Imports GBasic
Imports GData

Namespace GGCLient

    Public Class CConfig
        Public Property CardQuantity As Byte
    End Class

    Public Class GClient
        Public ReadOnly Property Code As New GBString("")
        Public ReadOnly Property CExternalRef As New GBString("")
        Public ReadOnly Property Name As New GBString("")
        Public ReadOnly Property CompanyCode As New GBString("")
        Public ReadOnly Property SurName As New GBString("")
        Public ReadOnly Property Sex As New GBString("")
        Public ReadOnly Property MobilNumber As New GBString("")
        Public ReadOnly Property Mail As New GBString("")
        Public ReadOnly Property TelephonNumber As New GBString("")
        Public ReadOnly Property Address1 As New GBString("")
        Public ReadOnly Property Address2 As New GBString("")
        Public ReadOnly Property Address3 As New GBString("")
        Public ReadOnly Property Address4 As New GBString("")
        Public ReadOnly Property Town As New GBString("")
        Public ReadOnly Property PostCode As New GBString("")
        Public ReadOnly Property Country_ListCode As New GBString("")
        Public ReadOnly Property ClientType As New GBString("")
        Public ReadOnly Property Mailing As New GBBoolean
        Public ReadOnly Property NPAI As New GBBoolean
        Public ReadOnly Property BirthDate As New GBDate
        Public Property CardQuantity As Byte

        ''' <summary>The columns of the table Client, in the order of Fields, then CardQuantity.</summary>
        Private Shared ReadOnly Columns As String() = {"Code", "CompanyCode", "CExternalRef", "Name", "SurName", "Sex", "MobilNumber", "Mail", "TelephonNumber",
            "Address1", "Address2", "Address3", "Address4", "Town", "PostCode", "Country_ListCode", "ClientType", "Mailing", "NPAI", "BirthDate", "CardQuantity"}

        Private Function Fields() As Object()
            Return {Code, CompanyCode, CExternalRef, Name, SurName, Sex, MobilNumber, Mail, TelephonNumber,
                Address1, Address2, Address3, Address4, Town, PostCode, Country_ListCode, ClientType, Mailing, NPAI, BirthDate}
        End Function

        ''' <summary>A date as the GBDate literals write it, or DBNull.</summary>
        Private Shared Function SqlDate(ByVal d As GBDate) As Object
            If d Is Nothing OrElse d.IsNull Then Return DBNull.Value
            Return d.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The values of Columns, as parameters.</summary>
        Private Function Values() As List(Of Object)
            Dim v As New List(Of Object)
            For Each f In Fields()
                v.Add(If(TypeOf f Is GBDate, SqlDate(f), f.Value))
            Next
            v.Add(CardQuantity)
            Return v
        End Function

        Friend Sub Fill(ByVal row As DataRow)
            Dim f As Object() = Fields()
            For i As Integer = 0 To f.Length - 1
                f(i).SQLToVB(row(Columns(i)))
            Next
            CardQuantity = If(IsDBNull(row("CardQuantity")), CByte(0), CByte(row("CardQuantity")))
        End Sub

        ''' <summary>Writes the client over the row of its code; False when there is no such row.</summary>
        Public Function Update() As Boolean
            Dim sets As String = String.Join(",", Columns.Select(Function(c, i) c & "=@p" & i))
            Return DsnDB.Execute("GGClient", "UPDATE Client SET " & sets & " WHERE Code=@p0", Values().ToArray()) = 1
        End Function

        ''' <summary>Inserts the client, with the date of the order that makes it; False when its code is taken.</summary>
        Public Function AddNew(Optional ByVal first As Boolean = False, Optional ByVal orderDate As GBDate = Nothing) As Boolean
            Dim v As List(Of Object) = Values()
            v.Add(SqlDate(orderDate))
            Dim names As String = String.Join(",", Columns) & ",OrderDate"
            Dim params As String = String.Join(",", v.Select(Function(x, i) "@p" & i))
            Return DsnDB.Execute("GGClient", "INSERT INTO Client (" & names & ") VALUES (" & params & ")", v.ToArray()) = 1
        End Function
    End Class

    Public Class GGC
        Private _config As CConfig

        ''' <summary>The client settings, read once from the table ClientConfig.</summary>
        Public ReadOnly Property CConfig As CConfig
            Get
                If _config Is Nothing Then
                    Dim t As DataTable = DsnDB.Rows("GGClient", "SELECT CardQuantity FROM ClientConfig")
                    If t Is Nothing OrElse t.Rows.Count = 0 Then Return New CConfig
                    _config = New CConfig With {.CardQuantity = CByte(t.Rows(0)(0))}
                End If
                Return _config
            End Get
        End Property

        ''' <summary>The photo folder, GPath\Photo, made when it is missing.</summary>
        Public ReadOnly Property PathPhoto As String
            Get
                Dim folder As String = GBasicCS.GG7.GetGPath() & "\Photo"
                IO.Directory.CreateDirectory(GFile.Resolve(folder))
                Return folder
            End Get
        End Property

        Private Shared Function FindBy(ByVal column As String, ByVal company As GBString, ByVal value As GBString, ByVal cli As GClient) As Boolean
            Dim t As DataTable = DsnDB.Rows("GGClient", "SELECT * FROM Client WHERE CompanyCode=@p0 AND " & column & "=@p1", company.Value, value.Value)
            If t Is Nothing OrElse t.Rows.Count = 0 Then Return False
            cli.Fill(t.Rows(0))
            Return True
        End Function

        Public Function FindClient(ByVal company As GBString, ByVal code As GBString, ByRef cli As GClient) As Boolean
            Return FindBy("Code", company, code, cli)
        End Function

        Public Function FindClientFromRef(ByVal company As GBString, ByVal ref As GBString, ByRef cli As GClient) As Boolean
            Return FindBy("CExternalRef", company, ref, cli)
        End Function

        ''' <summary>The largest number after the 2-character prefix among the client codes of that prefix, 0 when none.</summary>
        Public Sub FindLastClientCodeInDB(ByVal prefix As GBString, ByRef number As Integer)
            Dim t As DataTable = DsnDB.Rows("GGClient", "SELECT MAX(CAST(SUBSTR(Code, 3) AS INTEGER)) FROM Client WHERE SUBSTR(Code, 1, 2)=@p0", prefix.Value)
            number = If(t Is Nothing OrElse IsDBNull(t.Rows(0)(0)), 0, CInt(t.Rows(0)(0)))
        End Sub
    End Class

    Public Class GGCGlobal
        Public ReadOnly Property GGC As New GGC
    End Class

    Public Class GFlexTranslater
        Public ReadOnly Property FCode As New GBString("")

        ''' <summary>The Flexible code of a DTA code of that kind (COUNT: countries), from the table FlexTranslater.</summary>
        Public Function Find(ByVal kind As GBString, ByVal code As GBString) As Boolean
            Dim t As DataTable = DsnDB.Rows("GGClient", "SELECT FCode FROM FlexTranslater WHERE Kind=@p0 AND DCode=@p1", kind.Value, code.Value)
            If t Is Nothing OrElse t.Rows.Count = 0 Then Return False
            FCode.SQLToVB(t.Rows(0)(0))
            Return True
        End Function
    End Class

End Namespace
