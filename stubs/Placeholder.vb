Namespace SBRSE
End Namespace
