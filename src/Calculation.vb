''' <summary>
''' CalcDelegate maps an array of Double inputs to one Double; Calculation pairs such a function
''' with the Argument array it reads.
''' </summary>
Public Delegate Function CalcDelegate(ValueArray() As Double) As Double

Public Class Calculation

    Public Argument As Argument()
    Public CalcDelegate As CalcDelegate

    Public Sub New(ByVal Argument As Argument(), ByVal CalcDelegate As CalcDelegate)
        Me.Argument = Argument
        Me.CalcDelegate = CalcDelegate
    End Sub
End Class
