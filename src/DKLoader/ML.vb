Imports OpenNETCF.WindowsCE
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Partial Public Class ML
    Public Class TxtContainer
        Implements IContainer

#Region "Support for the IDisposable interface"

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Repeated Dispose calls do nothing after the first.
            If Not Me.disposedValue Then
                If disposing Then
                    ' Destroy all the components in the container
                    Dim i As Integer
                    For i = 0 To m_TxtList.Count - 1
                        Dim iComponent As cTxtComponent = CType(m_TxtList(i), cTxtComponent)
                        iComponent.Dispose()
                    Next

                    ' Clear the collection
                    m_TxtList.Clear()
                End If
            End If
            ' The flag is set even when disposing is False, so a later Dispose(True) will not
            ' dispose the items.
            Me.disposedValue = True
        End Sub

#End Region

        ' Keeps track of the container's components
        Public Sub New()
            m_TxtList = New ArrayList
        End Sub

        ' Adds components to the container
        Public Sub Add(ByVal iItem As IComponent, ByVal tName As String) Implements IContainer.Add
            ' The name is the item's key, sited and checked as in the one-argument Add.
            CType(iItem, cTxtComponent).TxtItem.tKey = tName
            Add(iItem)
        End Sub

        ' Adds components to the container
        Public Sub Add(ByVal iItem As IComponent) Implements IContainer.Add
            Dim i As Integer
            Dim iComponent As IComponent
            Dim iSite As cTxtSite

            ' Cast to TxtComponent
            Dim iTxtComp As cTxtComponent = CType(iItem, cTxtComponent)

            ' Check for duplicate key
            For i = 0 To m_TxtList.Count - 1
                iComponent = CType(m_TxtList(i), cTxtComponent)
                If Not iComponent.Site Is Nothing Then
                    ' Only items that have a site take part in the key check.
                    If iComponent.Site.Name.Equals(iTxtComp.TxtItem.tKey) Then
                        Throw New SystemException("The key already exists in the container")
                    End If
                End If
            Next i

            ' Create a TxtSite
            iSite = New cTxtSite(Me, iItem)
            ' The site name carries the key; the duplicate check and GetTxt both match on it.
            iSite.Name = iTxtComp.TxtItem.tKey
            iItem.Site = iSite

            ' Add the component
            m_TxtList.Add(iItem)
        End Sub

        Public Function GetTxt(ByVal iKey As String, ByVal iName As String) As String
            Dim i As Integer, iComponent As cTxtComponent

            ' We assume that only one of the components is named to
            ' avoid conflicts.
            For i = 0 To m_TxtList.Count - 1
                iComponent = CType(m_TxtList(i), cTxtComponent)
                If Not iComponent.Site Is Nothing Then
                    If iComponent.Site.Name.Equals(iKey) Then
                        ' Keys are unique among sited items, so the first match is the only one.
                        Return iComponent.TxtItem.tTxt
                    End If
                End If
            Next i

            ' No matching key, or an empty container, yields Nothing rather than an exception.
            Return Nothing
        End Function

        ' Removes items from the container
        Public Sub Remove(ByVal iItem As IComponent) Implements IContainer.Remove
            ' Cast to TxtComponent
            Dim iTxtComp As cTxtComponent = CType(iItem, cTxtComponent)
            Dim i As Integer

            For i = 0 To m_TxtList.Count - 1
                ' Only the first equal entry is removed.
                If iTxtComp.Equals(m_TxtList(i)) Then
                    m_TxtList.RemoveAt(i)
                    Exit For
                End If
            Next
        End Sub

        ' The components held by the container
        Public ReadOnly Property Components() As ComponentCollection Implements IContainer.Components
            Get
                ' ToArray copies the list, so later adds or removes are not reflected in a
                ' collection already returned.
                Return New ComponentCollection(CType(m_TxtList.ToArray(GetType(IComponent)), IComponent()))
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Class
