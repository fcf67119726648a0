' Öffnet gCnn: Modus "S" = Datenbank nName auf gSQLserver, Modus "A" = nName ist der ganze Verbindungstext.
' Die Anmeldung kommt aus PGUSER / PGPASSWORD.
Public Class dbConnection

    Public Sub Connect(ByVal nName As String, ByVal nModus As String)
        gDBsql = nModus
        If nModus = "S" Then
            Dim b As New NpgsqlConnectionStringBuilder With {.Host = gSQLserver, .Database = nName, .Options = "-c DateStyle=ISO\,DMY"}
            gCnn = New NpgsqlConnection(b.ConnectionString)
        Else
            gCnn = New NpgsqlConnection(nName)
        End If
        Try
            gCnn.Open()
        Catch ex As Exception
            Console.WriteLine("Connect " & nName & ": " & ex.Message)
        End Try
    End Sub

End Class
