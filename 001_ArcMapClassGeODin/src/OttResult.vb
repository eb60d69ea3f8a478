''' <summary>
''' Object types GeODinObject.SelectObject opens in GeODin: 0 a project (or the database),
''' 1 location queries, 2 measuring-point queries.
''' </summary>
Friend Enum OttResult
    PROJECT = 0
    LOCATION = 1
    LOCD_MP = 2
End Enum
