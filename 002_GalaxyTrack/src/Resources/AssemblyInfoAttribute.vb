Imports System.Reflection


<Assembly: AssemblyTitle("Galaxy Track")> 
<Assembly: AssemblyDescription("Assigns and Reads RFID tags with Galaxy Track.")> 
<Assembly: AssemblyCompany("Example Systems")> 
<Assembly: AssemblyProduct("Galaxy Track")> 
<Assembly: AssemblyCopyright("Copyright © Example Systems 2013")> 
<Assembly: AssemblyTrademark("")> 
<Assembly: AssemblyCulture("")> 

' Version information for an assembly consists of the following four values:
'  Major Version
'  Minor Version 
'  Build Number
'  Revision
<Assembly: AssemblyVersion("1.2.4.0")> 
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Tests")> 

Namespace Resources

    Friend Class AssemblyInfoAttribute
        Inherits Attribute

        Public Sub New(ByVal str As String)
            MyBase.New()
        End Sub
    End Class

End Namespace
