''' <summary>
''' The common part of showing a structure member: header and detail, each reporting in eResult
''' whether it showed something.
''' </summary>
Friend Interface IQDDisplayBase

    Sub ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext, ByRef eResult As QDeThreeState)
    Sub ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext, ByRef eResult As QDeThreeState)

End Interface
