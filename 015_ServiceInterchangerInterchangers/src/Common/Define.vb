' Enumerations listing the request methods and the request and response content kinds an
' interchange can use.
Namespace Common

    Public Enum InterchangeRequestMethodType

        [GET]
        POST

    End Enum

    Public Enum InterchangeRequestContentType

        NONE

        NET
        JSON
        FILE
    End Enum

    Public Enum InterchangeResponseContentType

        NONE

        NET
        JSON
        HTML

        FILE
        NUM
    End Enum


End Namespace
