' Lets the tests project reach the program's Friend members.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("CymeTra.Tests")>
