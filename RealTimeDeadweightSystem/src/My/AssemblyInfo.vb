Imports System.Runtime.CompilerServices

' The Visual Basic tests (../Tests) call the program's modules and forms, which are Friend.
<Assembly: InternalsVisibleTo("RealTimeDeadweightSystem.Tests")>
