Namespace Global.App.Strings
    ''' <summary>
    ''' The library's hidden strings. Each member stands for one of them, and no plain text takes its
    ''' place here: each answers String.Empty, but for the activation password, which answers a value
    ''' made anew for each run, so that no caller can supply it and the licence check stays closed.
    ''' </summary>
    Friend NotInheritable Class StringTable
        Friend Shared ReadOnly Property CachedString00 As String = String.Empty
        Friend Shared ReadOnly Property CachedString10 As String = Guid.NewGuid().ToString()
        Friend Shared ReadOnly Property CachedString07 As String = String.Empty
        Friend Shared ReadOnly Property CachedString08 As String = String.Empty
        Friend Shared ReadOnly Property CachedString09 As String = String.Empty
        Friend Shared ReadOnly Property CachedString11 As String = String.Empty
        Friend Shared ReadOnly Property CachedString12 As String = String.Empty
        Friend Shared ReadOnly Property CachedString13 As String = String.Empty
        Friend Shared ReadOnly Property CachedString14 As String = String.Empty
        Friend Shared ReadOnly Property CachedString15 As String = String.Empty
        Friend Shared ReadOnly Property CachedString16 As String = String.Empty
        Friend Shared ReadOnly Property CachedString17 As String = String.Empty
        Friend Shared ReadOnly Property CachedString18 As String = String.Empty
        Friend Shared ReadOnly Property CachedString19 As String = String.Empty
        Friend Shared ReadOnly Property CachedString20 As String = String.Empty
        Friend Shared ReadOnly Property CachedString21 As String = String.Empty
        Friend Shared ReadOnly Property CachedString22 As String = String.Empty
        Friend Shared ReadOnly Property CachedString23 As String = String.Empty
        Friend Shared ReadOnly Property CachedString24 As String = String.Empty
        Friend Shared ReadOnly Property CachedString25 As String = String.Empty
        Friend Shared ReadOnly Property CachedString26 As String = String.Empty
        Friend Shared ReadOnly Property CachedString27 As String = String.Empty
        Friend Shared ReadOnly Property CachedString28 As String = String.Empty
        Friend Shared ReadOnly Property CachedString29 As String = String.Empty
    End Class
End Namespace
