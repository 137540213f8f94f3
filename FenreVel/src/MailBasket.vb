' Eight mail baskets; Inbox is the zero default and Unknown comes second.
Option Strict On

Public Enum MailBasket
    Inbox
    Unknown
    Sent
    Drafts
    Outbox
    Deleted
    Spam
    Newsletters
End Enum
