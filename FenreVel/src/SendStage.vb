' Five send stages, from Draft to Sent or Refused; Draft is the zero default.
Option Strict On
Public Enum SendStage
    Draft
    Queued
    Sending
    Sent
    Refused
End Enum
