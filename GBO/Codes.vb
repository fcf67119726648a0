''' <summary>
''' Gives access to the code table: CODE_POS rows are read singly or as lists, and Parameter copies
''' four value columns of one code row into program-wide settings. Programmoptionen holds those
''' settings, and the first read of either property fills both through Standardwerte_initialisieren,
''' so the database connection must already work at that point.
''' </summary>
Public Class CODE_POS
    Public CTPcodename, CTPindex, CTPtext, CTPmemo1, CTPmemo2, CTPtxt1, CTPloek As String

    Public Function Lade_CODE_POS(ByVal nCode As String, ByVal nIndex As String) As CODE_POS
        Return Eins(Of CODE_POS)("SELECT * FROM CODE_POS WHERE CTPcodename = $1 AND CTPindex = $2", nCode, nIndex)
    End Function
End Class

Public Class CODE_POSListe
    Private l As New List(Of CODE_POS)

    Public Sub Load_CODE_POS_Liste(ByVal nArt As String, ByVal nWhere As String)
        l = Liste(Of CODE_POS)("SELECT * FROM CODE_POS " & nWhere)
    End Sub

    Public Function Count_CODE_POS() As Long
        Return l.Count
    End Function

    Public Function Get_CODE_POS(ByVal i As Long) As CODE_POS
        Return l(i - 1)
    End Function
End Class

' Parameter sind Codezeilen (z.B. Code "*PAR", Index "KMP") mit den Werten CTPx1, CTPx2, CTPx3, CTPz1.
Public Class Parameter
    Public x1 As String = "", x2 As String = "", x3 As String = ""
    Public z1 As Long

    Public Sub Code_lesen(ByVal nCode As String, ByVal nName As String)
        ' The aliases make Liste map the columns onto Parameter's own fields by name.
        Dim p = Eins(Of Parameter)("SELECT CTPx1 AS x1, CTPx2 AS x2, CTPx3 AS x3, CTPz1 AS z1 FROM CODE_POS WHERE CTPcodename = $1 AND CTPindex = $2", nCode, nName)
        ' With no matching row the defaults stay: "" for the texts and 0 for z1.
        If p Is Nothing Then Return
        x1 = p.x1 : x2 = p.x2 : x3 = p.x3 : z1 = p.z1
    End Sub

    ''' <summary>
    ''' Both settings objects are replaced with fresh ones, so calling this again reloads them from
    ''' the database.
    ''' </summary>
    Public Shared Sub Standardwerte_initialisieren()
        mKMP = New Parameter
        mKMP.Code_lesen("*PAR", "KMP")
        mPC4 = New Parameter
        mPC4.Code_lesen("*PAR", "PC4")
    End Sub
End Class

Public Module Programmoptionen
    Friend mKMP, mPC4 As Parameter

    Public ReadOnly Property PARKMP As Parameter
        Get
            If mKMP Is Nothing Then Parameter.Standardwerte_initialisieren()
            Return mKMP
        End Get
    End Property

    Public ReadOnly Property PARPC4 As Parameter
        Get
            If mPC4 Is Nothing Then Parameter.Standardwerte_initialisieren()
            Return mPC4
        End Get
    End Property
End Module
