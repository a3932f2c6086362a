Imports System.Reflection
Imports System.Runtime.CompilerServices

Public Module modAssemblyInfo
    Public ReadOnly Property AssemblyTitle As String
        Get
            ' Get all Title attributes on this assembly
            Dim attributes() As Object = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyTitleAttribute), False)
            ' If there is at least one Title attribute
            If attributes.Length > 0 Then
                ' Select the first one
                Dim titleAttribute As AssemblyTitleAttribute = CType(attributes(0), AssemblyTitleAttribute)
                ' If it is not an empty string, return it
                If titleAttribute.Title <> "" Then
                    Return titleAttribute.Title
                End If
            End If
            ' If there was no Title attribute, or if the Title attribute was the empty string, return the .exe name
            Return IO.Path.GetFileNameWithoutExtension(Assembly.GetExecutingAssembly().CodeBase)
        End Get
    End Property

    Public ReadOnly Property AssemblyProduct As String
        Get
            ' Get all Product attributes on this assembly
            Dim attributes() As Object = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyProductAttribute), False)
            ' If there is at least one Product attribute
            If attributes.Length > 0 Then
                ' Select the first one
                Dim productAttribute As AssemblyProductAttribute = CType(attributes(0), AssemblyProductAttribute)
                ' If it is not an empty string, return it
                If productAttribute.Product <> "" Then
                    Return productAttribute.Product
                End If
            End If
            ' If there was no Product attribute, or if the Product attribute was the empty string, return the .exe name
            Return IO.Path.GetFileNameWithoutExtension(Assembly.GetExecutingAssembly().CodeBase)
        End Get
    End Property
End Module
