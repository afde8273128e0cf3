Imports System.Configuration
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports Npgsql
Imports ServiceStack.OrmLite

Namespace Global.InovarDal

    ''' <summary>Opens connections to the database of a named connection string of the caller's config.</summary>
    Public Class IdentDbFactory
        Private ReadOnly _name As String

        Public Sub New(connectionStringName As String)
            _name = connectionStringName
        End Sub

        Public Function OpenDbConnection() As IDbConnection
            Dim cs = ConfigurationManager.ConnectionStrings(_name)
            If cs Is Nothing Then Throw New ConfigurationErrorsException("Missing connection string '" & _name & "'.")
            Dim cn As New NpgsqlConnection(cs.ConnectionString)
            cn.Open()
            Return cn
        End Function

        ''' <summary>A connection for writes; there is one database, so the same as OpenDbConnection.</summary>
        Public Function OpenWriteConnection() As IDbConnection
            Return OpenDbConnection()
        End Function
    End Class

    ''' <summary>
    ''' The data access of the ident database: one-call reads and writes that open their own
    ''' connection, and the saves that stamp the audit columns (CreatedBy/CreatedOn on insert,
    ''' ModifiedBy/ModifiedOn on update) with the given user.
    ''' </summary>
    Public Module IdentDataConnection

        Public ReadOnly Property DBFactory As New IdentDbFactory("Ident")

        Public Function [Select](Of T)(predicate As Expression(Of Func(Of T, Boolean))) As List(Of T)
            Using db = DBFactory.OpenDbConnection()
                Return db.Select(predicate)
            End Using
        End Function

        Public Function Any(Of T)(predicate As Expression(Of Func(Of T, Boolean))) As Boolean
            Using db = DBFactory.OpenDbConnection()
                Return db.Count(predicate) > 0
            End Using
        End Function

        Public Function FirstOrDefault(Of T)(predicate As Expression(Of Func(Of T, Boolean))) As T
            Using db = DBFactory.OpenDbConnection()
                Return db.FirstOrDefault(predicate)
            End Using
        End Function

        Public Function GetScalar(Of T, TKey)(field As Expression(Of Func(Of T, TKey)), predicate As Expression(Of Func(Of T, Boolean))) As TKey
            Using db = DBFactory.OpenDbConnection()
                Return db.GetScalar(field, predicate)
            End Using
        End Function

        Public Function GetByID(Of T)(id As Object) As T
            Using db = DBFactory.OpenDbConnection()
                Return db.GetById(Of T)(id)
            End Using
        End Function

        Public Function GetByIDs(Of T)(ids As System.Collections.IEnumerable) As List(Of T)
            Using db = DBFactory.OpenDbConnection()
                Return db.GetByIds(Of T)(ids)
            End Using
        End Function

        Public Sub Insert(Of T)(ParamArray rows As T())
            Using db = DBFactory.OpenDbConnection()
                db.Insert(rows)
            End Using
        End Sub

        ''' <summary>Saves the row (insert when its Id is 0, else update) stamped with user; returns it with its Id.</summary>
        Public Function Save(Of T)(row As T, user As String) As T
            Using db = DBFactory.OpenDbConnection()
                db.Save(row, user)
            End Using
            Return row
        End Function

        Public Function UpdateOnly(Of T, TKey)(model As T, onlyFields As Expression(Of Func(Of T, TKey)), predicate As Expression(Of Func(Of T, Boolean))) As Integer
            Using db = DBFactory.OpenDbConnection()
                Return db.UpdateOnly(model, onlyFields, predicate)
            End Using
        End Function

        Public Function DeleteByIdParam(Of T)(id As Object) As Integer
            Using db = DBFactory.OpenDbConnection()
                Return db.DeleteByIdParam(Of T)(id)
            End Using
        End Function

        Public Function SqlList(Of T)(sql As String, Optional params As Object = Nothing) As List(Of T)
            Using db = DBFactory.OpenDbConnection()
                Return db.SqlList(Of T)(sql, params)
            End Using
        End Function

        Public Function SqlScalar(Of T)(sql As String, Optional params As Object = Nothing) As T
            Using db = DBFactory.OpenDbConnection()
                Return db.SqlScalar(Of T)(sql, params)
            End Using
        End Function

        ''' <summary>Saves all rows stamped with user in one transaction; False, with nothing written, on any failure.</summary>
        Public Function SaveAllWithTransaction(Of T)(rows As IEnumerable(Of T), user As String) As Boolean
            Using db = DBFactory.OpenDbConnection(), tr = db.OpenTransaction()
                Try
                    db.SaveAll(rows, user)
                    tr.Commit()
                    Return True
                Catch ex As Exception
                    tr.Rollback()
                    Return False
                End Try
            End Using
        End Function

        ''' <summary>Saves the row on this connection, stamping the audit columns with user.</summary>
        <Extension>
        Public Sub Save(Of T)(db As IDbConnection, row As T, user As String)
            Stamp(db, row, user)
            db.Save(row)
        End Sub

        <Extension>
        Public Sub SaveAll(Of T)(db As IDbConnection, rows As IEnumerable(Of T), user As String)
            For Each row In rows
                db.Save(row, user)
            Next
        End Sub

        ''' <summary>
        ''' A new row (Id 0) gets CreatedBy/CreatedOn; a stored one ModifiedBy/ModifiedOn, and keeps its
        ''' stored CreatedBy/CreatedOn when the given row has none (a row rebuilt from a DTO).
        ''' </summary>
        Private Sub Stamp(Of T)(db As IDbConnection, row As T, user As String)
            Dim tp = If(GetType(T) Is GetType(Object), row.GetType(), GetType(T))
            Dim idp = tp.GetProperty("Id")
            Dim isNew = idp Is Nothing OrElse idp.GetValue(row) Is Nothing OrElse Convert.ToInt64(idp.GetValue(row)) = 0
            If isNew Then
                SetIfPresent(row, "CreatedBy", user)
                SetIfPresent(row, "CreatedOn", Now)
                Return
            End If
            SetIfPresent(row, "ModifiedBy", user)
            SetIfPresent(row, "ModifiedOn", Now)
            Dim createdOn = tp.GetProperty("CreatedOn")
            If createdOn Is Nothing OrElse Not IsEmpty(createdOn.GetValue(row)) Then Return
            Dim stored As Object = db.GetById(Of T)(idp.GetValue(row))
            If stored Is Nothing Then Return
            For Each name In {"CreatedOn", "CreatedBy"}
                Dim p = tp.GetProperty(name)
                If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(row, p.GetValue(stored))
            Next
        End Sub

        Private Function IsEmpty(v As Object) As Boolean
            Return v Is Nothing OrElse (TypeOf v Is Date AndAlso CDate(v) = Date.MinValue)
        End Function

        Private Sub SetIfPresent(row As Object, name As String, value As Object)
            Dim p = row.GetType().GetProperty(name)
            If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(row, value)
        End Sub

    End Module

End Namespace
