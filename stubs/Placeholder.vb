Namespace Global.ServiceStack.OrmLite
End Namespace
