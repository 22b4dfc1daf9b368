''' <summary>
''' Simple holders of public fields whose ToString override returns only the name field.
''' </summary>
Public Class spList
    Public name As String
    Public guid As String

    Public Overrides Function ToString() As String
        Return Me.name
    End Function
End Class

Public Class pbSection
    Public name As String
    Public filepath As String
    Public source As String

    ''' <summary>
    ''' Returns Nothing while name is unset.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.name
    End Function
End Class
