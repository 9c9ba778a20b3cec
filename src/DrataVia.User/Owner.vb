' Wraps DataMapping to add, read and delete owner records; Create and Delete report exceptions
' through Events.Raise, while GetInfo lets them propagate to the caller.
Imports DrataVia.ValueObjects
Imports DrataVia.Providers
Imports DrataVia.Monitoring
Imports DrataVia.Data

Public Class Owner

    Public Shared Function Create(ByVal OwnerInfo As DrataVia.ValueObjects.Owner) As Integer

        Try
            ' If AddItem or reading Id throws, the error is raised as an event and the function
            ' falls through, returning Integer's default of 0.
            DataMapping.AddItem(OwnerInfo, "")
            Return OwnerInfo.Id

        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Owner Management", ex.ToString(), EventCodes.DrataVia_Owner_Create, Nothing)
        End Try

    End Function

    Public Shared Function GetInfo(ByVal OwnerId As Integer, Optional ByVal FullLoad As Boolean = False) As DrataVia.ValueObjects.Owner

        Dim info As New DrataVia.ValueObjects.Owner

        ' GetItem fills the newly constructed info in place, and FullLoad is passed through
        ' unchanged.
        DataMapping.GetItem(info, OwnerId, "", FullLoad, False)

        Return info

    End Function

    Public Shared Function Delete(ByVal OwnerId As Integer) As Boolean
        Try

            Dim Owner As New DrataVia.ValueObjects.Owner
            ' The owner is loaded with FullLoad set to True, and each entry in its Roles and
            ' RoleGroups is deleted before the owner itself.
            DataMapping.GetItem(Owner, OwnerId, "", True, False)

            Dim indx As Int16

            For indx = 0 To Owner.Roles.Count - 1

                DataMapping.DeleteItem(Owner.Roles(indx), "")

            Next

            For indx = 0 To Owner.RoleGroups.Count - 1

                DataMapping.DeleteItem(Owner.RoleGroups(indx), "")

            Next

            DataMapping.DeleteItem(Owner, "")

            Return True

        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Owner.Delete", ex.ToString, EventCodes.DrataVia_Owner_Delete, ex)
            ' False means some step threw, and that exception has already been reported through
            ' Events.Raise.
            Return False
        End Try

    End Function

End Class
