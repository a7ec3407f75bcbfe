Namespace My.Resources
    ''' <summary>
    ''' The style sheet of the recipient card (RecipientView.CSS); /*SENDERCOLOR*/ is replaced by the
    ''' entry's colour. Stands in for the resource file, which the sources do not carry.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Friend ReadOnly Property RecipViewCSS As String
            Get
                Return "body { font-family: Segoe UI, sans-serif; font-size: 10pt; margin: 0; }
.fxc { display: flex; flex-direction: column; }
.fxr { display: flex; flex-direction: row; }
#hidden { display: none; }
#senderpic { display: flex; flex-direction: row; margin: 8px; }
#sender_colorbar { width: 6px; }
#sender_color { width: 6px; height: 100%; background-color: /*SENDERCOLOR*/; }
#sender_image img { width: 72px; height: 72px; }
#recipient { margin: 8px; }
#recipientname { font-size: 14pt; }
#mailto { cursor: pointer; width: 16px; height: 16px; }
#detailtabs div { cursor: pointer; padding: 4px 8px; }
.detailtab, .detailtabfill { display: flex; flex-wrap: wrap; }
.detailblock, .detailblockfill { margin: 8px; }
.detailblockfill { flex: 1; }
.propandlabel, .physaddress { margin-bottom: 6px; }
.propandlabel > div:first-child, .physaddress > div:first-child { color: gray; font-size: 8pt; }"
            End Get
        End Property
    End Module
End Namespace
