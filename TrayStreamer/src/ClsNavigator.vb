''' <summary>
''' Previous/next station walk over the favourites (sorted by name, as the tray menu) or the
''' last-played list (most recent first). The list is not circular: past either end Nothing is
''' returned.
''' </summary>
Module ClsNavigator

    Public Class ClsStationNavigator

        Public Enum NavSource
            Favorites
            LastPlayed
        End Enum

        Public Class NavEntry
            Public Property Id As Integer
            Public Property Name As String = ""
        End Class

        Private Entries As List(Of NavEntry)
        Private Position As Integer = -1
        Private CurrentId As Integer
        Private mSource As NavSource = NavSource.Favorites
        Private mLastPlayedLimit As Integer = 50

        ' A new source or limit means another list, so it is read again on next use.
        Public Property Source As NavSource
            Get
                Return mSource
            End Get
            Set(value As NavSource)
                If value <> mSource Then
                    mSource = value
                    Invalidate()
                End If
            End Set
        End Property

        Public Property LastPlayedLimit As Integer
            Get
                Return mLastPlayedLimit
            End Get
            Set(value As Integer)
                If value <> mLastPlayedLimit Then
                    mLastPlayedLimit = value
                    If mSource = NavSource.LastPlayed Then Invalidate()
                End If
            End Set
        End Property

        ' True when there is a station to go to in either direction.
        Public ReadOnly Property CanNavigate As Boolean
            Get
                Return PeekNext() IsNot Nothing OrElse PeekPrevious() IsNot Nothing
            End Get
        End Property

        ' The list is kept while walking, so the last-played list does not reorder under the
        ' walk each time a station plays. A station that is not in the kept list reloads it once;
        ' one that is not in the new list either (a favourite, shown while the player switches)
        ' leaves the kept list as it was.
        Public Sub SetCurrent(StationId As Integer)
            CurrentId = StationId
            Dim Fresh As Boolean = Entries Is Nothing
            Position = IndexOf(StationId)
            If Position < 0 AndAlso Not Fresh Then
                Dim Kept As List(Of NavEntry) = Entries
                Invalidate()
                Position = IndexOf(StationId)
                If Position < 0 Then Entries = Kept
            End If
        End Sub

        Public Sub Invalidate()
            Entries = Nothing
            Position = -1
        End Sub

        Public Function PeekNext() As NavEntry
            Return EntryAt(CurrentPosition(), 1)
        End Function

        Public Function PeekPrevious() As NavEntry
            Return EntryAt(CurrentPosition(), -1)
        End Function

        Public Function MoveNext() As NavEntry
            Return MoveTo(PeekNext())
        End Function

        Public Function MovePrevious() As NavEntry
            Return MoveTo(PeekPrevious())
        End Function

        Private Function MoveTo(Entry As NavEntry) As NavEntry
            If Entry Is Nothing Then Return Nothing
            CurrentId = Entry.Id
            Position = Entries.IndexOf(Entry)
            Return Entry
        End Function

        ' -1 when the current station is not in the list; the walk then has no start.
        Private Function CurrentPosition() As Integer
            If Entries Is Nothing Then Position = IndexOf(CurrentId)
            Return Position
        End Function

        ' Nothing without a current position or past the end of the list.
        Private Function EntryAt(Pos As Integer, Offset As Integer) As NavEntry
            If Pos < 0 Then Return Nothing
            Dim Index As Integer = Pos + Offset
            If Index < 0 OrElse Index >= Entries.Count Then Return Nothing
            Return Entries(Index)
        End Function

        Private Function IndexOf(StationId As Integer) As Integer
            If Entries Is Nothing Then Entries = LoadEntries()
            If StationId = 0 Then Return -1
            Return Entries.FindIndex(Function(E) E.Id = StationId)
        End Function

        ' Ids follow the menus: a catalogue StationId, or the negated tblFavoritesLink.Id for a
        ' favourite of another source.
        Private Function LoadEntries() As List(Of NavEntry)
            Dim Result As New List(Of NavEntry)
            Try
                Using dt As DataTable = If(mSource = NavSource.Favorites, GetFavorites(dbuser), GetLastPlayed(mLastPlayedLimit))
                    If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Result
                    Using dv As New DataView(dt)
                        If mSource = NavSource.Favorites Then dv.Sort = "StationName ASC"
                        For i As Integer = 0 To dv.Count - 1
                            Dim Name As String = SafeStr(dv.Item(i)("StationName"))
                            Dim Id As Integer = ColumnInt(dv.Item(i).Row, "StationId")
                            If Id <= 0 AndAlso mSource = NavSource.Favorites Then Id = ColumnInt(dv.Item(i).Row, "Id") * -1
                            If Id = 0 OrElse (mSource = NavSource.Favorites AndAlso Name.Length = 0) Then Continue For
                            Result.Add(New NavEntry With {.Id = Id, .Name = Name})
                        Next
                    End Using
                End Using
            Catch ex As Exception
                Logging.WriteLine("ClsStationNavigator.LoadEntries: " & ex.Message)
            End Try
            Return Result
        End Function

    End Class

End Module
