' Five things a spam mark can target, from address to body.
Option Strict On


Public Enum SpamMark
    Address
    Domain
    Subject
    List
    Body
End Enum
