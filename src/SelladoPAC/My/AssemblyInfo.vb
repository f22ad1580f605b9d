Imports System.Runtime.CompilerServices

' Las pruebas de modGeneral (un módulo Friend) entran por aquí.
<Assembly: InternalsVisibleTo("PruebasVB")>
