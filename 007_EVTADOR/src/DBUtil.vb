''' <summary>
''' Provides the " WHERE " or " AND " connector for dynamic SQL, flipping the by-reference bWhere on
''' first use. WhereAndOr emits AND once, then OR for later conditions.
''' </summary>
Public Class DBUtil

    Public Shared Function WhereAnd(ByRef bWhere As Boolean) As String
        If bWhere = False Then
            bWhere = True
            Return " WHERE "
        Else
            Return " AND "
        End If
    End Function

    Public Shared Function WhereAndOr(ByRef bWhere As Boolean, ByRef bAnd As Boolean) As String
        If bWhere = False Then
            bWhere = True
            Return " WHERE "
        ElseIf bAnd = False Then
            bAnd = True
            Return " AND "
        Else
            Return " OR "
        End If
    End Function


End Class
