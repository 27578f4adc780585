/* Stand-in for MEAIMB.DLL, the mail server's mailbox library (CylaTia/src/Mailbox.vb):
   MailboxGet and MailboxEdit over $WEBMAIL_DATA/records/mailboxes.txt.

   One mailbox a line, fields in IMAILBOXTYPE order separated by a tab (\t, \n and \\ escape a
   tab, a line break and a backslash inside a value), integers in decimal:
     Postoffice <TAB> Mailbox <TAB> RedirectAddress <TAB> RedirectStatus <TAB> Size <TAB> Limit <TAB> Status
   Postoffice and Mailbox are the key (record_find and record_change in common.h). Example:
     po	user		0	0	0	1 */
#include "common.h"

typedef struct {
    char Postoffice[256], Mailbox[256], RedirectAddress[512];
    int RedirectStatus, Size, Limit, Status;
} IMAILBOXTYPE;

static const field_t fields[] = {
    REC_TEXT(IMAILBOXTYPE, Postoffice), REC_TEXT(IMAILBOXTYPE, Mailbox), REC_TEXT(IMAILBOXTYPE, RedirectAddress),
    REC_INT(IMAILBOXTYPE, RedirectStatus), REC_INT(IMAILBOXTYPE, Size), REC_INT(IMAILBOXTYPE, Limit),
    REC_INT(IMAILBOXTYPE, Status) };
static const record_kind_t mailboxes = { "records/mailboxes.txt", fields, 7, { 0, 1 }, 2 };
static __thread int last_found = -1;

/* 1 found (the record filled in), 0 not found or no record file. */
API int MailboxGet(IMAILBOXTYPE *lpMailbox)
{
    return record_find(&mailboxes, &last_found, (char *)lpMailbox, 0);
}

/* Replaces the mailbox found by TargetMailbox's key with NewMailbox; 1 on success. */
API int MailboxEdit(IMAILBOXTYPE *TargetMailbox, IMAILBOXTYPE *NewMailbox)
{
    return record_change(&mailboxes, (char *)TargetMailbox, (char *)NewMailbox);
}
