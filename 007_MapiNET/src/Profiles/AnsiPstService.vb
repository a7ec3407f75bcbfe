' Gives a PST service's view of its providers. PstProvider picks the first provider whose resource
' type is PST. StoreProviders decodes PR_PST_HIDDEN_STORE_PROVIDERS as a guid array and looks up
' each guid in Providers.
Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Flags
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags.Utils

Namespace Profiles

    Public Class AnsiPstService
        Inherits Service

        Public Sub New(profileName As String, props As TableRow)
            MyBase.New(profileName, props)
        End Sub

        Public ReadOnly Property PstProvider As Provider
            Get
                ' Nothing when no provider has resource type PR_RT_PST. With several, the first in
                ' Providers order wins.
                Return Providers.FirstOrDefault(Function(__) __.ResourceType = PR_RESOURCE_TYPE.PR_RT_PST)
            End Get
        End Property

        ''' <summary>
        ''' Provider UID’s of PSTs to which information should be spooled.
        ''' </summary>
        ''' <seealso cref="https://interoperability.blob.core.windows.net/files/MS-OXOCFG/%5bMS-OXOCFG%5d.pdf"/>
        Public ReadOnly Property StoreProviders As Provider()
            Get

                If HasProp(PR_PST_HIDDEN_STORE_PROVIDERS) Then


                    Dim Ids = Prop(PR_PST_HIDDEN_STORE_PROVIDERS).BytesAsGuidArray

                    If Ids Is Nothing Then
                        Return {}
                    Else
                        Dim lst As New List(Of Provider)

                        ' IDs that GetProvider does not resolve are skipped, so the result can be
                        ' shorter than the stored list. A missing property, or one that decodes to
                        ' Nothing, gives an empty array rather than Nothing.
                        For Each ID In Ids

                            Dim provider As Provider = Me.Providers.GetProvider(ID)

                            If provider IsNot Nothing Then
                                lst.Add(provider)
                            End If

                        Next

                        Return lst.ToArray
                    End If

                Else
                    Return {}
                End If

            End Get
        End Property


    End Class

End Namespace
