' Reads settings that the host application keeps in the current user's registry, and turns missing
' or wrongly typed values into fixed fallbacks instead of throwing. Each getter reads one named
' value from the System subkey, whose path the nested Key structure builds. getRootDir also needs
' getHandle to return a positive value before it reads the root directory.
Namespace GeODin

    Friend Structure Registry
        ''' <summary>
        ''' Visual Basic structures must declare at least one instance field, so this byte only
        ''' satisfies that rule; all real members are Shared.
        ''' </summary>
        Private m_Unused As Byte

        Friend Shared Function getRootDir() As String
            ' A missing or non-numeric Handle makes getHandle return -1, so the root directory is
            ' read only when that value is positive.
            If getHandle() <= 0 Then
                Return ""
            Else
                Dim db As Object = Microsoft.Win32.Registry.GetValue(Registry.Key.System, "RootDir", "")
                If db Is Nothing OrElse Convert.ToString(db) = "" Then
                    Return ""
                Else
                    db = Convert.ToString(db)
                    ' GetFullPath resolves a relative stored path against the process's current
                    ' directory and throws on a malformed path.
                    Return Global.System.IO.Path.GetFullPath(db)
                End If
            End If
        End Function

        Friend Shared Function getHandle() As Long
            Dim db As Object = Microsoft.Win32.Registry.GetValue(Registry.Key.System, "Handle", Nothing)
            If db Is Nothing Then
                Return -1

            ElseIf TypeOf db Is Long Or TypeOf db Is Integer Then
                Return Convert.ToInt64(db)
            Else
                Return -1
            End If
        End Function

        Friend Shared Function getBuild() As String
            Dim db As Object = Microsoft.Win32.Registry.GetValue(Registry.Key.System, "Build", "")
            If db Is Nothing Then
                Return ""
            Else
                Return Convert.ToString(db)
            End If
        End Function

        Friend Shared Function getUserLId() As Long
            Dim db As Object = Microsoft.Win32.Registry.GetValue(Registry.Key.System, "UserLId", Nothing)
            If db Is Nothing Then
                ' An absent value gives 7, while a present but non-numeric value gives -1, so
                ' callers can tell the two cases apart.
                Return 7
            ElseIf TypeOf db Is Long Or TypeOf db Is Integer Then
                Return Convert.ToInt64(db)
            Else
                Return -1
            End If
        End Function

        Friend Structure Key
            Private m_Unused As Byte

            Public Shared ReadOnly Property GeODin As String
                Get
                    Return "HKEY_CURRENT_USER\Software\GeODin-System"
                End Get
            End Property
            Public Shared ReadOnly Property System As String
                Get
                    Return Key.GeODin & "\System"
                End Get
            End Property
            Public Shared ReadOnly Property Database As String
                Get
                    Return Key.GeODin & "\Database"
                End Get
            End Property
            ''' <summary>
            ''' Overload for one named database: aDbName "Main" yields the Database path followed by
            ''' \Main.
            ''' </summary>
            Public Shared ReadOnly Property Database(ByVal aDbName As String) As String
                Get
                    Return Key.GeODin & "\Database\" & aDbName
                End Get
            End Property
        End Structure
    End Structure

End Namespace
