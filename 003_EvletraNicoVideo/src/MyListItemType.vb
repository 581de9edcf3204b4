''' <summary>マイリストの項目の種類を表します。</summary>
Public Enum MyListItemType
    ''' <summary>
    ''' Implicit values: Video is 0 and the default, and PictureList is 1.
    ''' </summary>
    Video
    PictureList
End Enum
