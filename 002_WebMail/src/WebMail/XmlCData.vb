Namespace WebMail
' Text that the pages put between <![CDATA[ and ]]>: a "]]>" in it is split over two sections.
Public Module XmlCData
    Public Function CDataText(ByVal value As String) As String
        Return Replace(value, "]]>", "]]]]><![CDATA[>")
    End Function
End Module
End Namespace
