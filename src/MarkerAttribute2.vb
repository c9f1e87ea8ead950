''' <summary>
''' Data-free marker attribute, applied once to constructors, methods, structures or classes.
''' </summary>
<AttributeUsage(AttributeTargets.Constructor Or AttributeTargets.Method Or AttributeTargets.Struct Or AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Friend NotInheritable Class MarkerAttribute2
    Inherits System.Attribute

End Class
