' Manages one feature class in a workspace: delete removes it, create clears an existing one, and
' alter recreates it and adds fields built from a row collection. The CLSCompliant attribute here
' applies to the whole assembly, not just this file.
<Assembly: CLSCompliant(True)>

Namespace Data

  Public Class XFClass
    Private TelvirixWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
    Private TelvirixFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Private TelvirixFieldMapping As Generic.Dictionary(Of String, String)
    Private Name As String
    Private Text As String

    Public Function exists() As Boolean

    End Function

    ''' <summary>
    ''' With a held feature class, it is deleted through IDataset and the field mapping cleared;
    ''' otherwise the class is opened by Name and deleted only if CanDelete allows. Every failure in
    ''' either branch is swallowed, so the caller cannot tell whether anything was removed.
    ''' </summary>
    Public Sub delete()
      If TelvirixFClass IsNot Nothing Then
        Try
          With CType(TelvirixFClass, ESRI.ArcGIS.Geodatabase.IDataset)
            .Delete()
          End With
          TelvirixFClass = Nothing
          TelvirixFieldMapping.Clear()
        Catch ex As Exception
        End Try

      Else
        Try
          Dim FWksp = CType(TelvirixWorkspace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
          Try
            With CType(FWksp.OpenFeatureClass(Name), ESRI.ArcGIS.Geodatabase.IDataset)
              Try
                If .CanDelete Then
                  .Delete()
                End If
              Catch ex As Exception
              End Try
            End With
          Catch ex As Exception
          End Try
        Catch ex As Exception
        End Try
      End If
    End Sub

    Public Sub create()
      If exists() Then
        delete()
      End If

    End Sub

    Public Sub alter(ByRef RowCollection As IXRowCollection)
      ' create runs first, then FieldsForWorkspace builds the fields from the row collection using
      ' the workspace and the field mapping, and each returned field is added to the held feature
      ' class in index order.
      create()
      Dim FCC As ESRI.ArcGIS.Geodatabase.IFields2 = RowCollection.FieldsForWorkspace(TelvirixWorkspace, TelvirixFieldMapping)
      With CType(TelvirixFClass, ESRI.ArcGIS.Geodatabase.IClass)
        Try
          For i = 0 To FCC.FieldCount - 1
            .AddField(FCC.Field(i))
          Next
        Catch ex As Exception
          Throw ex
        End Try
      End With

    End Sub
  End Class

  Public Class FClassTelvirixX

    Public Sub delete()

    End Sub

    Public Sub create()

    End Sub

    Public Sub alter()

    End Sub
  End Class
End Namespace
