/* Stand-in for MEAIMF.DLL, the mail server's mail filter library (CylaTia/src/Filter.vb,
   Criteria.vb, Task.vb): FilterGet, FindFirst, FindNext, Add, Edit and Remove, and the same for
   Criteria and Task, over three record files in $WEBMAIL_DATA/records:
     filters.txt   FilterEntryID, CriteriaID, ActionID, Status, Description, Note, Postoffice,
                   Mailbox, Order, Logic, ScoreMode, Score        (key FilterEntryID)
     criteria.txt  CriteriaID, RuleID, Values, Status, CriteriaType, Description, Frequency,
                   Postoffice, Mailbox                            (key CriteriaID, RuleID)
     tasks.txt     ActionID, TaskID, Values, Status, TaskType, Description, Postoffice, Mailbox
                                                                  (key ActionID, TaskID)
   One record a line, fields in the order of the VB structure separated by a tab (\t, \n and \\
   escape a tab, a line break and a backslash inside a value), integers in decimal. Postoffice and
   Mailbox belong to every key, which searches, edits and removals go by (record_find and
   record_change in common.h; the wrappers send no Postoffice or Mailbox with an Edit's new
   record, so it keeps the stored ones). Example filter:
     FLT1	CRT1	CRT1	1	From the boss		po	user	0		0	0 */
#include "common.h"

typedef struct {
    char FilterEntryID[128], CriteriaID[128], ActionID[128];
    int Status;
    char Description[128], Note[1024], Postoffice[128], Mailbox[128];
    int Order;
    char Logic[1024];
    int ScoreMode, Score;
} IFILTERENTRYTYPE;

typedef struct {
    char CriteriaID[128], RuleID[128], Values[2048];
    int Status;
    char CriteriaType[128], Description[128];
    int Frequency;
    char Postoffice[128], Mailbox[128];
} ICRITERIAENTRYTYPE;

typedef struct {
    char ActionID[128], TaskID[128], Values[128];
    int Status;
    char TaskType[128], Description[1024], Postoffice[128], Mailbox[128];
} ITASKENTRYTYPE;

static const field_t filter_fields[] = {
    REC_TEXT(IFILTERENTRYTYPE, FilterEntryID), REC_TEXT(IFILTERENTRYTYPE, CriteriaID), REC_TEXT(IFILTERENTRYTYPE, ActionID),
    REC_INT(IFILTERENTRYTYPE, Status), REC_TEXT(IFILTERENTRYTYPE, Description), REC_TEXT(IFILTERENTRYTYPE, Note),
    REC_TEXT(IFILTERENTRYTYPE, Postoffice), REC_TEXT(IFILTERENTRYTYPE, Mailbox), REC_INT(IFILTERENTRYTYPE, Order),
    REC_TEXT(IFILTERENTRYTYPE, Logic), REC_INT(IFILTERENTRYTYPE, ScoreMode), REC_INT(IFILTERENTRYTYPE, Score) };
static const field_t criteria_fields[] = {
    REC_TEXT(ICRITERIAENTRYTYPE, CriteriaID), REC_TEXT(ICRITERIAENTRYTYPE, RuleID), REC_TEXT(ICRITERIAENTRYTYPE, Values),
    REC_INT(ICRITERIAENTRYTYPE, Status), REC_TEXT(ICRITERIAENTRYTYPE, CriteriaType), REC_TEXT(ICRITERIAENTRYTYPE, Description),
    REC_INT(ICRITERIAENTRYTYPE, Frequency), REC_TEXT(ICRITERIAENTRYTYPE, Postoffice), REC_TEXT(ICRITERIAENTRYTYPE, Mailbox) };
static const field_t task_fields[] = {
    REC_TEXT(ITASKENTRYTYPE, ActionID), REC_TEXT(ITASKENTRYTYPE, TaskID), REC_TEXT(ITASKENTRYTYPE, Values), REC_INT(ITASKENTRYTYPE, Status),
    REC_TEXT(ITASKENTRYTYPE, TaskType), REC_TEXT(ITASKENTRYTYPE, Description), REC_TEXT(ITASKENTRYTYPE, Postoffice),
    REC_TEXT(ITASKENTRYTYPE, Mailbox) };

static const record_kind_t filters = { "records/filters.txt", filter_fields, 12, { 0, 6, 7 }, 3 };
static const record_kind_t criteria = { "records/criteria.txt", criteria_fields, 9, { 0, 1, 7, 8 }, 4 };
static const record_kind_t tasks = { "records/tasks.txt", task_fields, 8, { 0, 1, 6, 7 }, 4 };

RECORD_LIBRARY(Filter, IFILTERENTRYTYPE, filters)
RECORD_LIBRARY(Criteria, ICRITERIAENTRYTYPE, criteria)
RECORD_LIBRARY(Task, ITASKENTRYTYPE, tasks)
