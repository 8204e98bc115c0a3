/* Stand-in for comctl32.dll's TaskDialogIndirect, which Linux lacks: prints the dialog's texts to
 * standard output and answers OK; the verification box is reported checked when the dialog asks
 * for it to start checked. The layout is the callers' declaration (packed to 4, UTF-16 strings). */
#include <stdint.h>
#include <stdio.h>

#pragma pack(push, 4)
typedef struct {
    uint32_t cbSize;
    void *hwndParent;
    void *hInstance;
    int32_t dwFlags;
    int32_t dwCommonButtons;
    const uint16_t *pszWindowTitle;
    void *MainIcon;
    const uint16_t *pszMainInstruction;
    const uint16_t *pszContent;
    uint32_t cButtons;
    void *pButtons;
    int32_t nDefaultButton;
    uint32_t cRadioButtons;
    void *pRadioButtons;
    int32_t nDefaultRadioButton;
    const uint16_t *pszVerificationText;
    const uint16_t *pszExpandedInformation;
    const uint16_t *pszExpandedControlText;
    const uint16_t *pszCollapsedControlText;
    void *FooterIcon;
    const uint16_t *pszFooter;
    void *pfCallback;
    void *lpCallbackData;
    uint32_t cxWidth;
} TASKDIALOGCONFIG;
#pragma pack(pop)

#define TDF_VERIFICATION_FLAG_CHECKED 0x0100
#define IDOK 1

/* Prints a UTF-16 text as UTF-8 between label and end (an empty text prints nothing). */
static void print(const char *label, const uint16_t *text, const char *end)
{
    if (!text || !*text) return;
    printf("%s", label);
    for (; *text; text++) {
        uint32_t c = *text;
        if (c >= 0xD800 && c < 0xDC00 && text[1] >= 0xDC00 && text[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++text - 0xDC00);
        if (c < 0x80) putchar(c);
        else if (c < 0x800) printf("%c%c", 0xC0 | c >> 6, 0x80 | (c & 63));
        else if (c < 0x10000) printf("%c%c%c", 0xE0 | c >> 12, 0x80 | (c >> 6 & 63), 0x80 | (c & 63));
        else printf("%c%c%c%c", 0xF0 | c >> 18, 0x80 | (c >> 12 & 63), 0x80 | (c >> 6 & 63), 0x80 | (c & 63));
    }
    printf("%s", end);
}

int32_t TaskDialogIndirect(const TASKDIALOGCONFIG *config, int32_t *button, int32_t *radioButton, int32_t *verificationChecked)
{
    int checked = (config->dwFlags & TDF_VERIFICATION_FLAG_CHECKED) != 0;
    printf("TaskDialog");
    print(" [", config->pszWindowTitle, "]");
    putchar('\n');
    print("  ", config->pszMainInstruction, "\n");
    print("  ", config->pszContent, "\n");
    print("  ", config->pszExpandedInformation, "\n");
    print("  ", config->pszFooter, "\n");
    print(checked ? "  [x] " : "  [ ] ", config->pszVerificationText, "\n");
    printf("  -> OK\n");
    fflush(stdout);
    if (button) *button = IDOK;
    if (radioButton) *radioButton = 0;
    if (verificationChecked) *verificationChecked = checked && config->pszVerificationText;
    return 0;
}
