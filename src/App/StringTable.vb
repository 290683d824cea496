Namespace Global.App.Strings
    ''' <summary>
    ''' The library's hidden strings. Each member stands for one of them, and no plain text takes its
    ''' place here: each answers String.Empty, but for the activation password, which answers a value
    ''' made anew for each run, so that no caller can supply it and the licence check stays closed.
    ''' </summary>
    Friend NotInheritable Class StringTable
        Private Shared ReadOnly RunKey As String = Guid.NewGuid().ToString()

        Friend Shared Function CachedString00() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString10() As String
            Return RunKey
        End Function

        Friend Shared Function CachedString07() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString08() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString09() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString11() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString12() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString13() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString14() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString15() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString16() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString17() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString18() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString19() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString20() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString21() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString22() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString23() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString24() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString25() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString26() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString27() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString28() As String
            Return String.Empty
        End Function

        Friend Shared Function CachedString29() As String
            Return String.Empty
        End Function
    End Class
End Namespace
