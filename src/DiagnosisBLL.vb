Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Declares no members, so it holds no state and runs no queries.
    ''' </summary>
    Public Class DiagnosisBLL
    End Class
End Namespace
