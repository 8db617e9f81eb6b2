/*
 * Stand-in for QSRPOSi.dll, the kitchen display's interface library (a device that cannot be had
 * here), built as libQSRPOSi.so. It exports the 18 calls that cQSR makes under plain names;
 * ValvoNia.exe.config maps the decorated EntryPoints of QsrPosi.vb onto them.
 *
 * It keeps one state: InitializeNetwork with a non-empty address initialises (an empty one gives
 * QSRPOSI_STATUS_INVALIDARGS), CloseNetwork ends it, and any other call while not initialised
 * gives QSRPOSI_STATUS_UNINITIALIZED; NewItemEx refuses an item of no quantity with
 * QSRPOSI_STATUS_INVALIDARGS. Each call prints one line on standard output with its
 * arguments, so that a run shows what reached the kitchen.
 */
#include <stdint.h>
#include <stdio.h>

#define QSRPOSI_STATUS_SUCCESS 0
#define QSRPOSI_STATUS_INVALIDARGS 2
#define QSRPOSI_STATUS_UNINITIALIZED 4

/* Layouts of QsrPosi.vb: sequential, UTF-16 names of fixed length, Booleans as one byte. */
typedef struct {
    int32_t Version, Size, CheckNumber, Terminal, DestinationId, ServerId, TentNumber;
    uint8_t Training;
    int32_t GuestCount, CourseNumber, PagerId;
    uint16_t TableName[31], ServerName[31], CustomerName[31], CourseName[21], DestinationName[31];
} CheckEx;

typedef struct {
    int32_t Version, Size, Type, ItemNumber, ParentItemNumber, ItemId, Department, Category;
    int32_t RoutingCategory, PriorityValue, PriorityTime, PriorityPercent, RushTime, RushPercent;
    int32_t Seat, Quantity;
    float UnitPrice;
    int32_t ModifierIds[3], IdealCookTimes[4];
    int32_t CookTimeModificationPercent, PlateTime, VDPRoutingMask, VideoRoutingMask;
    uint8_t Appetizer, FreeItem, AlwaysFollowParent, CutItem, AddItem;
    uint16_t Description[51], PrinterDescription[51], AlternateDescription[51];
    uint16_t ModifierDescription[3][51];
    uint8_t SubstitutionItem;
} ItemEx;

static int m_bInitialised = 0;

/* UTF-16 read up to its NUL (or iMax characters), as UTF-8 into static buffer iBuffer of five. */
static const char *Utf8(const uint16_t *pText, int iMax, int iBuffer)
{
    static char szBuffers[5][256];
    char *p = szBuffers[iBuffer], *pEnd = szBuffers[iBuffer] + sizeof(szBuffers[0]) - 4;
    int n;

    for (n = 0; pText != NULL && n < iMax && pText[n] != 0 && p < pEnd; n++) {
        uint16_t c = pText[n];
        if (c < 0x80) {
            *p++ = (char)c;
        } else if (c < 0x800) {
            *p++ = (char)(0xC0 | (c >> 6));
            *p++ = (char)(0x80 | (c & 0x3F));
        } else {
            *p++ = (char)(0xE0 | (c >> 12));
            *p++ = (char)(0x80 | ((c >> 6) & 0x3F));
            *p++ = (char)(0x80 | (c & 0x3F));
        }
    }
    *p = '\0';
    return szBuffers[iBuffer];
}

static int Result(void)
{
    int iRet = m_bInitialised ? QSRPOSI_STATUS_SUCCESS : QSRPOSI_STATUS_UNINITIALIZED;
    printf(" -> %d\n", iRet);
    fflush(stdout);
    return iRet;
}

int16_t InitializeNetwork(const char *szIP, uint16_t iPort, uint16_t iKdsPort)
{
    int iRet = (szIP != NULL && szIP[0] != '\0') ? QSRPOSI_STATUS_SUCCESS : QSRPOSI_STATUS_INVALIDARGS;
    if (iRet == QSRPOSI_STATUS_SUCCESS) m_bInitialised = 1;
    printf("QSR InitializeNetwork ip=%s port=%u kdsPort=%u -> %d\n", szIP ? szIP : "", iPort, iKdsPort, iRet);
    fflush(stdout);
    return (int16_t)iRet;
}

int32_t CloseNetwork(void)
{
    m_bInitialised = 0;
    printf("QSR CloseNetwork -> 0\n");
    fflush(stdout);
    return QSRPOSI_STATUS_SUCCESS;
}

int32_t PingServer(int32_t iTimeOut)
{
    printf("QSR PingServer timeout=%d", iTimeOut);
    return Result();
}

static int32_t Check(const char *szCall, const CheckEx *p)
{
    printf("QSR %s check=%d terminal=%d destination=%d:%s server=%d:%s tent=%d training=%d guests=%d course=%d:%s pager=%d table=%s customer=%s",
           szCall, p->CheckNumber, p->Terminal, p->DestinationId, Utf8(p->DestinationName, 31, 0), p->ServerId,
           Utf8(p->ServerName, 31, 1), p->TentNumber, p->Training, p->GuestCount, p->CourseNumber,
           Utf8(p->CourseName, 21, 2), p->PagerId, Utf8(p->TableName, 31, 3), Utf8(p->CustomerName, 31, 4));
    return Result();
}

int32_t NewCheckEx(CheckEx *p) { return Check("NewCheckEx", p); }

int32_t NewCourseEx(CheckEx *p) { return Check("NewCourseEx", p); }

int32_t NewItemEx(int32_t iCheck, int32_t iCourse, ItemEx *p)
{
    printf("QSR NewItemEx check=%d course=%d type=%d item=%d parent=%d id=%d department=%d category=%d seat=%d qty=%d price=%.2f priority=%d cooktime=%d description=%s",
           iCheck, iCourse, p->Type, p->ItemNumber, p->ParentItemNumber, p->ItemId, p->Department, p->Category,
           p->Seat, p->Quantity, p->UnitPrice, p->PriorityValue, p->IdealCookTimes[0], Utf8(p->Description, 51, 0));
    if (m_bInitialised && p->Quantity < 1) {
        printf(" -> %d\n", QSRPOSI_STATUS_INVALIDARGS);
        fflush(stdout);
        return QSRPOSI_STATUS_INVALIDARGS;
    }
    return Result();
}

int32_t TotalCourse(int32_t iCheck, int32_t iCourse, float fSubTotal, float fTax, float fTotal)
{
    printf("QSR TotalCourse check=%d course=%d subtotal=%.2f tax=%.2f total=%.2f", iCheck, iCourse, fSubTotal, fTax, fTotal);
    return Result();
}

int32_t CancelItem(int32_t iCheck, int32_t iCourse, int32_t iItem, int32_t iQty)
{
    printf("QSR CancelItem check=%d course=%d item=%d qty=%d", iCheck, iCourse, iItem, iQty);
    return Result();
}

int32_t TenderCheck(int32_t iCheck, float fSubTotal, float fTax, float fTotal, float fTender, float fChange)
{
    printf("QSR TenderCheck check=%d subtotal=%.2f tax=%.2f total=%.2f tender=%.2f change=%.2f", iCheck, fSubTotal, fTax, fTotal, fTender, fChange);
    return Result();
}

int32_t CancelCheck(int32_t iCheck)
{
    printf("QSR CancelCheck check=%d", iCheck);
    return Result();
}

int32_t SetTableCheckPrintedEx(const uint16_t *pTable, int32_t iCheck)
{
    printf("QSR SetTableCheckPrintedEx table=%s check=%d", Utf8(pTable, 31, 0), iCheck);
    return Result();
}

int32_t SetTableCheckPaidEx(const uint16_t *pTable, int32_t iCheck)
{
    printf("QSR SetTableCheckPaidEx table=%s check=%d", Utf8(pTable, 31, 0), iCheck);
    return Result();
}

int32_t SetTableDirtiedEx(const uint16_t *pTable)
{
    printf("QSR SetTableDirtiedEx table=%s", Utf8(pTable, 31, 0));
    return Result();
}

int32_t SetTableOpenedEx(const uint16_t *pTable, int32_t iGuests)
{
    printf("QSR SetTableOpenedEx table=%s guests=%d", Utf8(pTable, 31, 0), iGuests);
    return Result();
}

int32_t SetCheckPagerId(int32_t iCheck, int32_t iPager)
{
    printf("QSR SetCheckPagerId check=%d pager=%d", iCheck, iPager);
    return Result();
}

int32_t SetCheckCustomerName(int32_t iCheck, const uint16_t *pName)
{
    printf("QSR SetCheckCustomerName check=%d customer=%s", iCheck, Utf8(pName, 31, 0));
    return Result();
}

int32_t SetCheckDestinationEx(int32_t iCheck, int32_t iDestination, const uint16_t *pName)
{
    printf("QSR SetCheckDestinationEx check=%d destination=%d:%s", iCheck, iDestination, Utf8(pName, 31, 0));
    return Result();
}

int32_t SetCheckTableName(int32_t iCheck, const uint16_t *pName)
{
    printf("QSR SetCheckTableName check=%d table=%s", iCheck, Utf8(pName, 31, 0));
    return Result();
}
