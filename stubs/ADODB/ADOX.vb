' STAND-IN for the ADOX COM library (ADO Extensions): the Catalog of a connection's database with
' its Tables and their Columns, read from MariaDB's information_schema; a Column's new Name renames it.
Namespace ADOX

    Public Class Catalog
        Public Property ActiveConnection As ADODB.Connection
        Private t As Tables

        ''' <summary>The tables and views of the connection's database, by name, read on first use.</summary>
        Public ReadOnly Property Tables As Tables
            Get
                If t IsNot Nothing Then Return t
                t = New Tables
                Dim rs = ActiveConnection.Execute("SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() ORDER BY TABLE_NAME")
                Do While Not rs.EOF
                    t.List.Add(New Table With {.Cn = ActiveConnection, .Name = rs.Fields(0).Value})
                    rs.MoveNext()
                Loop
                Return t
            End Get
        End Property
    End Class

    Public Class Tables
        Friend List As New List(Of Table)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Table
            Get
                If Not TypeOf Index Is String Then Return List(CInt(Index))
                Return List.First(Function(t) String.Equals(t.Name, Index, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class Table
        Friend Cn As ADODB.Connection
        Public Property Name As String

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns With {.Table = Me}
            End Get
        End Property
    End Class

    Public Class Columns
        Friend Table As Table

        ''' <summary>The column of that name, in any case.</summary>
        Default Public ReadOnly Property Item(Index As String) As Column
            Get
                Dim rs As New ADODB.Recordset
                rs.Open("SELECT * FROM `" & Table.Name.Replace("`", "``") & "` WHERE 1=2", Table.Cn)
                Return New Column With {.Table = Table, .ColumnName = rs.Fields(Index).Name}
            End Get
        End Property
    End Class

    Public Class Column
        Friend Table As Table, ColumnName As String

        ''' <summary>Setting the name renames the column in its table.</summary>
        Public Property Name As String
            Get
                Return ColumnName
            End Get
            Set(value As String)
                Table.Cn.Execute("ALTER TABLE `" & Table.Name.Replace("`", "``") & "` RENAME COLUMN `" & ColumnName.Replace("`", "``") & "` TO `" & value.Replace("`", "``") & "`")
                ColumnName = value
            End Set
        End Property
    End Class

End Namespace
