''' <summary>
''' Determines whether cached blocks may be combined into an executable file.
''' </summary>
Public NotInheritable Class ExecutableCacheLaunchPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True when current cached blocks can be read without pending cleanup.
    ''' </summary>
    Public Shared Function CanLaunchCachedExecutable(cacheRewriteRequired As Boolean, cacheIsBusy As Boolean) As Boolean
        ' Returns False only when a rewrite is required while the cache is busy. Any other
        ' combination allows the launch.
        Return Not cacheRewriteRequired OrElse Not cacheIsBusy
    End Function
End Class
