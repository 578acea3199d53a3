''' <summary>The assertions the tests use; a failed one throws with what was expected.</summary>
Module Check

    Sub Equal(expected As Object, actual As Object, Optional what As String = "")
        If Not Object.Equals(expected, actual) AndAlso Not (expected IsNot Nothing AndAlso actual IsNot Nothing AndAlso expected.ToString() = actual.ToString()) Then
            Throw New Exception(what & " expected <" & If(expected, "Nothing").ToString() & "> but was <" & If(actual, "Nothing").ToString() & ">")
        End If
    End Sub

    Sub IsTrue(condition As Boolean, Optional what As String = "")
        If Not condition Then Throw New Exception("expected true: " & what)
    End Sub
End Module
