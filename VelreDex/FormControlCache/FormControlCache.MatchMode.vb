Namespace FormControlCache
    ''' <summary>
    ''' FormControlCache 查找的 matchMode 取值（见 MatchString：4 = VB Like 通配符，# 转数字）
    ''' </summary>
    Public Enum MatchMode
        VBLike = 4
    End Enum
End Namespace
