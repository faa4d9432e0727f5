Imports System.Reflection
Imports System.Runtime.CompilerServices

<Assembly: AssemblyTitle("Updater")>
<Assembly: AssemblyProduct("Updater")>
<Assembly: InternalsVisibleTo("Updater.Tests")>
