Imports ImageData.cal0
Imports ImageData.cal3
Imports ImageData.imageData3
Imports Regression
Namespace WCSTransform
    ''' <summary>
    ''' Each value is a distinct power of two, so every transformation type has its own bit; unknown
    ''' is zero and sets no bit.
    ''' </summary>
    Public Enum TransformationTypes
        unknown = 0
        LINEAR = 1
        SIN = 2
        SIP = 4
        TAN = 8
    End Enum
End Namespace
