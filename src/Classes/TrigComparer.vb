Imports System.Collections

Namespace Classes
    ''' <summary>
    ''' Orders keys made of one leading character and a number by their numeric value, so 10 sorts
    ''' after 9 rather than after 1.
    ''' </summary>
    <Serializable()> Public Class TrigComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
            Implements System.Collections.IComparer.Compare

            ' Compare only the numbers after the Trigger/Condition in case there are ever more than 10
            x = x.Substring(1)
            y = y.Substring(1)
            ' Throws if the text after the first character is not a whole number.
            Dim tmpX As Integer = Convert.ToInt32(x)
            Dim tmpY As Integer = Convert.ToInt32(y)

            Select Case True
                Case tmpX < tmpY
                    Return -1
                Case tmpX = tmpY
                    Return 0
                Case tmpX > tmpY
                    Return 1
            End Select
            ''-----SHOULD NOT BE HERE

        End Function
    End Class
End Namespace
