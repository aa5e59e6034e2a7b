Partial Public Class WordGenerator

  ''' <summary>
  ''' The xmlns declaration is needed so the w: prefix resolves when the XML is parsed as the
  ''' content of the SdtBlock.
  ''' </summary>
  Private Shared Function ReturnTOCContent() As String
    Return "<w:sdtContent xmlns:w=" & """" & "http://schemas.openxmlformats.org/wordprocessingml/2006/main" & """" & ">" &
                "<w:p>" &
                  "<w:r>" &
                    "<w:fldChar w:fldCharType=" & """" & "begin" & """" & "/>" &
                  "</w:r>" &
                  " <w:r>" &
                     "<w:instrText xml:space=" & """" & "preserve" & """" & ">TOC \o " & """" & "1 - 3" & """" & "\h \z \u</w:instrText >" &
                  "</w:r> " &
                  "<w:r>" &
                      "<w:fldChar w:fldCharType=" & """" & "end" & """" & "/>" &
                  "</w:r>" &
                  "</w:p> " &
              "</w:sdtContent>"
  End Function

End Class
