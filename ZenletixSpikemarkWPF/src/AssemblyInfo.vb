Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows


<Assembly: ComVisible(False)>
<Assembly: CLSCompliant(True)>

<Assembly: AssemblyTitle("SpikeMark")>
<Assembly: AssemblyDescription("Show Control at it's finest.")>
<Assembly: AssemblyCompany("Example Stage Systems")>
<Assembly: AssemblyProduct("SpikeMark")>
<Assembly: AssemblyTrademark("Example Stage Systems")>

<Assembly: AssemblyVersion("6.2.2.0")>
<Assembly: AssemblyFileVersion("6.2.2.0")>

<Assembly: InternalsVisibleTo("WpfTestUtils")>
<Assembly: InternalsVisibleTo("UnitTestUtils")>
