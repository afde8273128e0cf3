Imports SubSonic

Namespace Global.InovarProfissionalDAL.DAL

    ''' <summary>
    ''' One vocational global synthesis row. Its values are read and written by column name through
    ''' RecordBase's GetColumnValue and SetColumnValue.
    ''' </summary>
    Public Class EquipaPedagogicaSintese
        Inherits RecordBase

        ''' <summary>
        ''' The key column is Pk_EquipaPedagogicaSinteses (plural), unlike the table name, and
        ''' ProfessorService.DaPKEquipaPedagogicaSinteses reads it under that name. ModifiedBy is in
        ''' the schema but has no property here.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "EquipaPedagogicaSintese", "Pk_EquipaPedagogicaSinteses", "Fk_Matricula", "Fk_Turma", "Fk_Aluno", "Periodo", "Observacoes", "ModifiedBy")

        ''' <summary>
        ''' Only three columns have handles here. Fk_Turma, Fk_Aluno and Periodo are reached only
        ''' through the string names in the properties below.
        ''' </summary>
        Public Class Columns
            Public Shared ReadOnly Pk_EquipaPedagogicaSinteses As TableSchema.TableColumn = Schema("Pk_EquipaPedagogicaSinteses")
            Public Shared ReadOnly Fk_Matricula As TableSchema.TableColumn = Schema("Fk_Matricula")
            Public Shared ReadOnly Observacoes As TableSchema.TableColumn = Schema("Observacoes")
        End Class

        ''' <summary>Loads the summary with that key; an unknown key (0) gives a new one.</summary>
        Public Sub New(pk As Integer)
            ' Key 0 loads nothing and yields a new record. DaPKEquipaPedagogicaSinteses returns 0
            ' when the student has no synthesis for that class and period.
            MyBase.New(Schema, pk)
        End Sub

        Public Property Fk_Matricula As Integer
            Get
                ' The column names in these accessors are plain strings, so renaming a column in
                ' Schema means renaming it here too; a mismatch shows only at run time.
                Return GetColumnValue(Of Integer)("Fk_Matricula")
            End Get
            Set(value As Integer)
                SetColumnValue("Fk_Matricula", value)
            End Set
        End Property

        Public Property Fk_Turma As Integer
            Get
                Return GetColumnValue(Of Integer)("Fk_Turma")
            End Get
            Set(value As Integer)
                SetColumnValue("Fk_Turma", value)
            End Set
        End Property

        Public Property Fk_Aluno As Integer
            Get
                Return GetColumnValue(Of Integer)("Fk_Aluno")
            End Get
            Set(value As Integer)
                SetColumnValue("Fk_Aluno", value)
            End Set
        End Property

        Public Property Periodo As Integer
            Get
                Return GetColumnValue(Of Integer)("Periodo")
            End Get
            Set(value As Integer)
                SetColumnValue("Periodo", value)
            End Set
        End Property

        Public Property Observacoes As String
            Get
                Return GetColumnValue(Of String)("Observacoes")
            End Get
            Set(value As String)
                SetColumnValue("Observacoes", value)
            End Set
        End Property
    End Class

End Namespace
