' Build support: the XAML compiler marks its generated window classes with this attribute, which the
' .NET Framework reference assemblies leave out of Microsoft.VisualBasic.
Namespace Global.Microsoft.VisualBasic.CompilerServices
    <AttributeUsage(AttributeTargets.Class, Inherited:=False)>
    Friend NotInheritable Class DesignerGeneratedAttribute
        Inherits Attribute
    End Class
End Namespace
