''' <summary>
''' Conjunto de datos de los usuarios de la base de la caché (ver TodosUsuarios.sql), el que llena
''' TodosUsuariosTableAdapters.UsuarioTableAdapter.
''' </summary>
Partial Public Class TodosUsuarios
    Inherits DataSet

    Public ReadOnly Usuario As New UsuarioDataTable()

    Public Sub New()
        MyBase.New("TodosUsuarios")
        Tables.Add(Usuario)
    End Sub

    Partial Public Class UsuarioDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("Usuario")
            Columns.Add("idUsuario", GetType(Integer))
            Columns.Add("Grupo_idGrupo", GetType(Integer))
            Columns.Add("NombreUsuario", GetType(String))
            Columns.Add("Password_2", GetType(String))
            PrimaryKey = New DataColumn() {Columns("idUsuario")}
        End Sub
    End Class
End Class

' Conjuntos de datos que Form1 solo declara (Form1.CintaYGrupos.Designer.vb); no se llenan en ninguna parte.
Partial Public Class AdministradorDataSet
    Inherits DataSet
End Class

Partial Public Class GetNombreUsuario
    Inherits DataSet
End Class

Partial Public Class GetNombreGrupo
    Inherits DataSet
End Class

Namespace AdministradorDataSetTableAdapters
    Partial Public Class UsuarioTableAdapter
        Inherits System.ComponentModel.Component
    End Class
End Namespace

Namespace GetNombreUsuarioTableAdapters
    Partial Public Class UsuarioTableAdapter
        Inherits System.ComponentModel.Component
    End Class
End Namespace

Namespace GetNombreGrupoTableAdapters
    Partial Public Class GrupoTableAdapter
        Inherits System.ComponentModel.Component
    End Class
End Namespace
