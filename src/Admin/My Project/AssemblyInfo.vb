Imports System.Runtime.CompilerServices

' Las pruebas manejan los controles de Form1 (Friend) como lo haría el usuario.
<Assembly: InternalsVisibleTo("PruebasVB")>
