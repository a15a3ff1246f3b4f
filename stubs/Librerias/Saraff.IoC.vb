' Stand-in for the Saraff.IoC container, which is not served here: the members FormScanner calls.
Namespace Saraff.IoC

    Public Class ServiceContainer
        Implements IDisposable

        Private ReadOnly _Enlaces As New Dictionary(Of Type, Type)
        Private ReadOnly _Creados As New List(Of Object)

        Public Sub Bind(Of TService, TImpl As TService)()
            _Enlaces(GetType(TService)) = GetType(TImpl)
        End Sub

        Public Function CreateInstance(Of T)() As T
            Return CType(Crear(GetType(T)), T)
        End Function

        ''' <summary>
        ''' Each writable property whose type is bound gets a new instance of the bound class.
        ''' </summary>
        Private Function Crear(tipo As Type) As Object
            Dim instancia As Object = Activator.CreateInstance(tipo)
            _Creados.Add(instancia)

            For Each propiedad As Reflection.PropertyInfo In tipo.GetProperties()
                If propiedad.CanWrite AndAlso _Enlaces.ContainsKey(propiedad.PropertyType) Then
                    propiedad.SetValue(instancia, Crear(_Enlaces(propiedad.PropertyType)))
                End If
            Next

            Return instancia
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each instancia As IDisposable In _Creados.OfType(Of IDisposable)()
                instancia.Dispose()
            Next
            _Creados.Clear()
        End Sub
    End Class
End Namespace
