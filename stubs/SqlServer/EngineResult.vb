' Stand-in (test double) for the company's SQL Server: what a batch gives back (result sets, row
' counts) and the error it raises.
Namespace SqlServerStandIn

    ''' <summary>What one statement gave: a result set (Columns not empty) or a row count.</summary>
    Public Class ResultSet
        Public ReadOnly Property Columns As New List(Of String)
        ''' <summary>The .NET type of each column: String, Int32, Int64, Double, Decimal or DateTime.</summary>
        Public ReadOnly Property Types As New List(Of Type)
        ''' <summary>The rows; a NULL is DBNull.Value.</summary>
        Public ReadOnly Property Rows As New List(Of Object())
        ''' <summary>Rows an INSERT, UPDATE or DELETE changed; -1 for other statements.</summary>
        Public Property RowsAffected As Integer = -1
        ''' <summary>The statement's first word in capitals: SELECT, INSERT, UPDATE, DELETE, CREATE, …</summary>
        Public Property Command As String = ""

        Public ReadOnly Property HasColumns As Boolean
            Get
                Return Columns.Count > 0
            End Get
        End Property
    End Class

    ''' <summary>What a batch gave, one entry per statement that ran, in order.</summary>
    Public Class EngineResult
        Public ReadOnly Property Results As New List(Of ResultSet)

        ''' <summary>The result sets (statements that return columns).</summary>
        Public ReadOnly Property Sets As List(Of ResultSet)
            Get
                Return Results.Where(Function(r) r.HasColumns).ToList()
            End Get
        End Property

        ''' <summary>Rows the batch's INSERT, UPDATE and DELETE statements changed; -1 when none ran.</summary>
        Public ReadOnly Property RowsAffected As Integer
            Get
                Dim counted = Results.Where(Function(r) r.RowsAffected >= 0).ToList()
                Return If(counted.Count = 0, -1, counted.Sum(Function(r) r.RowsAffected))
            End Get
        End Property

        ''' <summary>The first column of the first row of the first result set; Nothing for no row or NULL.</summary>
        Public ReadOnly Property Scalar As Object
            Get
                Dim first = Results.FirstOrDefault(Function(r) r.HasColumns AndAlso r.Rows.Count > 0)
                If first Is Nothing OrElse first.Rows(0)(0) Is DBNull.Value Then Return Nothing
                Return first.Rows(0)(0)
            End Get
        End Property
    End Class

    ''' <summary>A statement failed. Number follows SQL Server's (208 unknown table, 207 unknown column, …).</summary>
    Public Class EngineException
        Inherits Exception

        Public ReadOnly Property Number As Integer
        ''' <summary>What the batch gave before the failing statement.</summary>
        Public Property Completed As New EngineResult

        Public Sub New(message As String, number As Integer)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

End Namespace
