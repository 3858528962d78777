''' <summary>
''' Marks a worksheet function: the name it has in the worksheet and each argument count it is
''' registered for.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class ComputableAttribute
    Inherits Attribute

    Public ReadOnly Property Name As String
    Public ReadOnly Property ArgumentCounts As Integer()

    Public Sub New(name As String, ParamArray argumentCounts As Integer())
        Me.Name = name
        Me.ArgumentCounts = argumentCounts
    End Sub
End Class
