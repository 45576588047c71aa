Namespace Ectd
Partial Public NotInheritable Class EctdEditProject

End Class
End Namespace
