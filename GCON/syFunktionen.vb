''' <summary>
''' General helpers for building and cleaning file names, handling NULL values and checking for
''' digits. SQLBefehl builds every NpgsqlCommand that the data layer runs on the shared gCnn and
''' fills in gDBsql's date rewriting. CreateFileName uses CleanFileName, so every part of a built
''' name passes the same character cleanup.
''' </summary>
Public Module syFunktionen

    Public Enum enumObjectType
        otString
        ''' <summary>
        ''' A second name for the same value 0.
        ''' </summary>
        StrType = otString
        DateType
    End Enum

    Public Function CreateDirectory(ByVal nPfad As String) As Boolean
        Try
            ' Backslashes become the platform separator, and missing parent folders are created as
            ' well; an existing folder is not an error.
            Directory.CreateDirectory(nPfad.Replace("\"c, Path.DirectorySeparatorChar))
            Return True
        Catch ex As Exception
            Console.WriteLine("CreateDirectory " & nPfad & ": " & ex.Message)
            Return False
        End Try
    End Function

    Public Function CheckDBNull(ByVal nWert As Object, ByVal nTyp As enumObjectType) As Object
        ' Nothing and DBNull become Date.MinValue for DateType and "" for every other type.
        If nWert IsNot Nothing AndAlso Not IsDBNull(nWert) Then Return nWert
        If nTyp = enumObjectType.DateType Then Return Date.MinValue
        Return ""
    End Function

    Public Function IsNumeric(ByVal nText As String) As Boolean
        ' Accepts only unsigned whole numbers with optional surrounding spaces: " 7 " is true,
        ' while "-3", "1.5" and "" are false.
        Return Regex.IsMatch(If(nText, ""), "^\s*\d+\s*$")
    End Function

    Public Function CreateFileName(ByVal nProjektnr As Long, ByVal nGFnummer As Long, ByVal nStoreID As Long, ByVal nArt As String, ByVal nTitel As String) As String
        ' Example: (12, 345, 678, "B", "Brief?") gives "12_B345_678_Brief_".
        Return CleanFileName(nProjektnr & "_" & nArt & nGFnummer & "_" & nStoreID & "_" & nTitel)
    End Function

    Public Function CleanFileName(ByVal nText As String) As String
        ' Replaces characters Windows forbids in file names and control characters with "_", then
        ' trims spaces and removes trailing dots.
        Return Regex.Replace(If(nText, ""), "[\\/:*?""<>|\x00-\x1F]", "_").Trim().TrimEnd("."c)
    End Function

    ' Der eine Weg aller SQL-Befehle: öffnet gCnn bei Bedarf, hängt die Werte als $1, $2 ... an und
    ' schreibt in Modus "A" Access-Datumsliterale #MM/dd/yyyy HH:mm:ss# und #yyyy/MM/dd# in Zeitstempel um.
    Public Function SQLBefehl(ByVal nSQL As String, ByVal ParamArray nWerte() As Object) As NpgsqlCommand
        ' Close comes first because a broken connection has to be closed before it can be opened
        ' again.
        If gCnn.State <> ConnectionState.Open Then
            gCnn.Close()
            gCnn.Open()
        End If
        If gDBsql = "A" Then
            ' M/d/yyyy with an optional time becomes TIMESTAMP 'yyyy-M-d time'; the second pattern
            ' handles year-first dates.
            nSQL = Regex.Replace(nSQL, "#(\d{1,2})/(\d{1,2})/(\d{4})( \d{1,2}:\d{2}(:\d{2})?)?#", "TIMESTAMP '$3-$1-$2$4'")
            nSQL = Regex.Replace(nSQL, "#(\d{4})/(\d{1,2})/(\d{1,2})#", "TIMESTAMP '$1-$2-$3'")
        End If
        Dim c As New NpgsqlCommand(nSQL, gCnn)
        For Each w In nWerte
            ' Date.MinValue stands for "no date" and is sent as NULL; other dates lose their Local
            ' or Utc kind before Npgsql sees them, and Nothing is sent as NULL.
            If TypeOf w Is Date Then w = If(w = Date.MinValue, DBNull.Value, CObj(Date.SpecifyKind(w, DateTimeKind.Unspecified)))
            c.Parameters.Add(New NpgsqlParameter With {.Value = If(w, DBNull.Value)})
        Next
        Return c
    End Function

End Module
