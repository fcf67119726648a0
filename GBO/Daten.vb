' Bildet die öffentlichen Felder einer Klasse auf die Spalten der gleichnamigen Tabelle ab.
' Felder mit "_" am Anfang kommen aus Verknüpfungen und werden nur gelesen.
Friend Module Daten

    Private Function Felder(ByVal nTyp As Type) As FieldInfo()
        ' Einfügen and Ändern take names and values from this same array, so the order GetFields
        ' returns does not matter.
        Return nTyp.GetFields(BindingFlags.Public Or BindingFlags.Instance).Where(Function(f) Not f.Name.StartsWith("_")).ToArray
    End Function

    Private Function Feldwert(ByVal o As Object, ByVal f As FieldInfo) As Object
        ' A Nothing string is sent as "" rather than NULL; other values pass unchanged, and
        ' SQLBefehl turns Date.MinValue into NULL.
        Return If(f.FieldType Is GetType(String), If(f.GetValue(o), ""), f.GetValue(o))
    End Function

    Friend Function Liste(Of T As New)(ByVal nSQL As String, ByVal ParamArray nWerte() As Object) As List(Of T)
        Dim l As New List(Of T)
        Using c = SQLBefehl(nSQL, nWerte), r = c.ExecuteReader
            While r.Read
                Dim o As New T
                For i = 0 To r.FieldCount - 1
                    ' The match ignores case because PostgreSQL folds unquoted names to lower
                    ' case, so a column read as "adadnr" still reaches ADadnr; columns with no
                    ' matching field are skipped.
                    Dim f = GetType(T).GetField(r.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If f Is Nothing Then Continue For
                    If r.IsDBNull(i) Then
                        ' For value types Nothing sets the default, so NULL becomes 0 or
                        ' Date.MinValue, and NULL text becomes "".
                        f.SetValue(o, If(f.FieldType Is GetType(String), "", Nothing))
                    Else
                        ' Converts for example an integer column into a Long field; a value that
                        ' cannot be converted throws.
                        f.SetValue(o, Convert.ChangeType(r.GetValue(i), f.FieldType))
                    End If
                Next
                l.Add(o)
            End While
        End Using
        Return l
    End Function

    Friend Function Eins(Of T As {Class, New})(ByVal nSQL As String, ByVal ParamArray nWerte() As Object) As T
        ' Reads every matching row, then returns the first one, or Nothing when there is none.
        Return Liste(Of T)(nSQL, nWerte).FirstOrDefault
    End Function

    Friend Function Wert(ByVal nSQL As String, ByVal ParamArray nWerte() As Object) As Object
        Using c = SQLBefehl(nSQL, nWerte)
            Dim w = c.ExecuteScalar
            ' Gives Nothing both for no row and for a NULL result, which is why callers wrap it in
            ' If(..., default).
            Return If(IsDBNull(w), Nothing, w)
        End Using
    End Function

    Friend Function Ausführen(ByVal nSQL As String, ByVal ParamArray nWerte() As Object) As Boolean
        Try
            Using c = SQLBefehl(nSQL, nWerte)
                ' True only when at least one row changed. Errors go to the console and give
                ' False, so callers cannot tell a failure from "no row".
                Return c.ExecuteNonQuery > 0
            End Using
        Catch ex As Exception
            Console.WriteLine("SQL-Fehler: " & ex.Message)
            Return False
        End Try
    End Function

    Friend Function Einfügen(ByVal o As Object) As Boolean
        Dim fs = Felder(o.GetType)
        ' The table is named after the class; for AD_CI this builds "INSERT INTO AD_CI (ACIadnr,
        ' ACIart, ACIkontakt) VALUES ($1, $2, $3)".
        Return Ausführen("INSERT INTO " & o.GetType.Name & " (" & String.Join(", ", fs.Select(Function(f) f.Name)) & ") VALUES (" &
                         String.Join(", ", fs.Select(Function(f, i) "$" & (i + 1))) & ")", fs.Select(Function(f) Feldwert(o, f)).ToArray)
    End Function

    ' nSchlüssel: Schlüsselfelder mit Komma getrennt; ohne nFelder werden alle übrigen Felder geschrieben.
    Friend Function Ändern(ByVal o As Object, ByVal nSchlüssel As String, ByVal ParamArray nFelder() As String) As Boolean
        Dim k = nSchlüssel.Split(","c)
        ' Named fields are looked up by exact case, and an unknown name throws. Example
        ' Update_AD_CI: SET ACIkontakt = $1 WHERE ACIadnr = $2 AND ACIart = $3, and the values
        ' follow in that same order through Concat.
        Dim fs = If(nFelder.Length > 0, nFelder.Select(Function(n) o.GetType.GetField(n)).ToArray, Felder(o.GetType).Where(Function(f) Not k.Contains(f.Name)).ToArray)
        Dim ks = k.Select(Function(n) o.GetType.GetField(n)).ToArray
        Return Ausführen("UPDATE " & o.GetType.Name & " SET " & String.Join(", ", fs.Select(Function(f, i) f.Name & " = $" & (i + 1))) &
                         " WHERE " & String.Join(" AND ", ks.Select(Function(f, i) f.Name & " = $" & (fs.Length + i + 1))),
                         fs.Concat(ks).Select(Function(f) Feldwert(o, f)).ToArray)
    End Function

End Module
