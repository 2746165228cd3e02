' Stand-in for the Composite UI Application Block (CAB), the host program that creates the
' service and fills the properties marked with this attribute. CAB itself is not rebuilt.
Namespace Microsoft.Practices.CompositeUI

    <AttributeUsage(AttributeTargets.Property)>
    Public Class ServiceDependencyAttribute
        Inherits Attribute
    End Class

End Namespace
