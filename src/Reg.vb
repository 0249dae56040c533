Namespace Global.PitSCls
    ''' <summary>
    ''' Keeps the program's dates in the machine's registry, each as a value named after its Name.
    ''' </summary>
    Public Class Reg
        Public Enum Name
            Install
        End Enum

        Private ReadOnly valueName As Name

        Public Sub New(ByVal valueName As Name)
            Me.valueName = valueName
        End Sub

        ' Stores the date only where none is stored yet: returns 0 when one was, and leaves it.
        Public Function SaveValue(ByVal value As Date) As Integer
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\PIT-S")
                If key.GetValue(valueName.ToString()) IsNot Nothing Then Return 0
                key.SetValue(valueName.ToString(), value.ToString("o"))
                Return 1
            End Using
        End Function
    End Class
End Namespace
