' Wraps the data layer for generic entities. Insert, Update and Delete build a command from the
' object through CommandSql and run it through DAL. ListT and Find run an IDbCommand built by the
' caller and fill objects by reflection, matching each result column name to a public property of
' T. Both dispose the command they receive, so it cannot be reused afterwards.
Namespace NFeLib.AcessoDados
''' <summary>
''' Executa comandos de manipulação de banco de dados
''' </summary>
Public Class DataCommand
    ''' <summary>
    ''' Inclui um novo objeto no banco de dados
    ''' </summary>
    Public Shared Function Insert(Of T)(objectType As T) As Integer
        ' Returns whatever DAL.ExecuteNonQuery reports for the generated statement; Update and
        ' Delete follow the same path.
        Return DAL.ExecuteNonQuery(CommandSql.Insert(objectType))
    End Function
    ''' <summary>
    ''' Atualiza os dados do objeto
    ''' </summary>
    Public Shared Function Update(Of T)(objectType As T) As Integer
        Return DAL.ExecuteNonQuery(CommandSql.Update(objectType))
    End Function
    ''' <summary>
    ''' Deleta o objeto
    ''' </summary>
    Public Shared Function Delete(Of T)(objectType As T) As Integer
        Return DAL.ExecuteNonQuery(CommandSql.Delete(objectType))
    End Function
    Public Shared Function MaxValue(Of T)(objectType As T, field As String) As Object
        ' Returns the single scalar as it comes from DAL, so the caller must convert it to the
        ' column's type.
        Return DAL.ExecuteScalar(CommandSql.MaxValue(objectType, field))
    End Function
    ''' <summary>
    ''' Retornar o Command de Delete
    ''' </summary>
    Public Shared Function CommandDelete(Of T)(objectType As T) As IDbCommand
        Return CommandSql.Delete(objectType)
    End Function
    ''' <summary>
    ''' Busca uma Lista de Objetos
    ''' </summary>
    Public Shared Function ListT(Of T As {Class, New})(
                command As IDbCommand) As List(Of T)
        Dim listobjects = New List(Of T)
        Try
        Using dr = DAL.GetDataReader(command)
            If Not dr Is Nothing Then
                While dr.Read
                    Dim Classobject = Activator.CreateInstance(Of T)()
                    For i = 0 To dr.FieldCount - 1
                        Dim property_name = dr.GetName(i)
                        ' Every column name must match a public property of T, so SELECT lists
                        ' have to use property names as column names or aliases.
                        Dim typeProperty = GetType(T).GetProperty(dr.GetName(i))
                        ' DBNull, and any value VB treats as equal to Nothing, is written as
                        ' Nothing, so the property takes its type's default.
                        typeProperty.SetValue(Classobject, If(IsDBNull(dr(i)) OrElse dr(i) = Nothing, Nothing, dr(i)), Nothing)
                    Next
                    listobjects.Add(Classobject)
                End While
            End If
        End Using
        Finally
        ' Disposed in Finally so the command is released even when reading or property assignment
        ' throws.
        command.Dispose()
        End Try
        Return listobjects
    End Function
    ''' <summary>
    ''' Localiza um objeto
    ''' </summary>
    Public Shared Function Find(Of T As {Class, New})(cmd As IDbCommand) As T
        Dim listobjects = New List(Of T)
        Dim x = New T
        Try
        Using dr = DAL.GetDataReader(cmd)
            If Not dr Is Nothing Then
                While dr.Read
                    x = New T
                    For i = 0 To dr.FieldCount - 1
                        Dim property_name = dr.GetName(i)
                        Dim value = dr(i)
                        Dim typeProperty = GetType(T).GetProperty(dr.GetName(i))
                        typeProperty.SetValue(x, If(IsDBNull(dr(i)) OrElse dr(i) = Nothing, Nothing, dr(i)), Nothing)
                    Next
                    listobjects.Add(x)
                End While
            End If
        End Using
        Finally
        cmd.Dispose()
        End Try
        ' Every row is read but only the first is returned; with no rows the result is Nothing,
        ' not the empty instance created before the loop.
        If listobjects.Count > 0 Then
            Return listobjects(0)
        Else
            Return Nothing
        End If
    End Function

End Class
End Namespace
