Module modVariables
    ''' <summary>
    ''' Constant whose value is its own name.
    ''' </summary>
    Public Const NOOFINCREMENT As String = "NOOFINCREMENT"
    ''' <summary>
    ''' A field, not a constant, so any code can reassign it.
    ''' </summary>
    Public STOREDCOUNT As String = "STOREDCOUNT"
End Module
