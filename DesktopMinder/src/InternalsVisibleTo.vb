' The tests (tests/Tests.vbproj) reach the program's Friend members, as its own menus and frame do.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Tests")>
