/* Stand-in for IQHDT_DLL.dll, the native phonetic engine behind IQHDT_API (src/IQHDT_API.vb).
 * It is not the engine: it gives back the Zhuyin symbols it is handed, or spells each Zhuyin
 * syllable as a whole in Hanyu or Tongyong pinyin, tones as digits. Only the calls that
 * CharToMapCode makes are here. Strings are UTF-16, as CharSet.Unicode passes them. */
#include <stdbool.h>
#include <stdio.h>
#include <stdint.h>
#include <string.h>

#define MAX_HANDLES 16
#define BUF_LEN 256

static int used[MAX_HANDLES + 1];
static uint16_t buffers[MAX_HANDLES + 1][BUF_LEN];

/* The initials ㄅ to ㄙ (U+3105 to U+3119) in order: Hanyu, then Tongyong pinyin. */
static const char *initials[2][21] = {
    {"b", "p", "m", "f", "d", "t", "n", "l", "g", "k", "h", "j", "q", "x", "zh", "ch", "sh", "r", "z", "c", "s"},
    {"b", "p", "m", "f", "d", "t", "n", "l", "g", "k", "h", "j", "c", "s", "jh", "ch", "sh", "r", "z", "c", "s"},
};

/* A medial and final, or either alone, spelled in Hanyu after an initial and alone, then in
 * Tongyong after an initial and alone; a missing spelling is the first. A pair comes before its
 * first symbol alone, so the first match is the longest. Spellings are Latin-1 (\xea ê, \xfc ü). */
static const struct { uint16_t symbols[2]; const char *spelling[4]; } rimes[] = {
    {{0x311A}, {"a"}}, {{0x311B}, {"o"}}, {{0x311C}, {"e"}}, {{0x311D}, {"\xea", "\xea", "e", "e"}},
    {{0x311E}, {"ai"}}, {{0x311F}, {"ei"}}, {{0x3120}, {"ao"}}, {{0x3121}, {"ou"}},
    {{0x3122}, {"an"}}, {{0x3123}, {"en"}}, {{0x3124}, {"ang"}}, {{0x3125}, {"eng"}}, {{0x3126}, {"er"}},
    {{0x3127, 0x311A}, {"ia", "ya", "ia", "ya"}}, {{0x3127, 0x311D}, {"ie", "ye", "ie", "ye"}},
    {{0x3127, 0x3120}, {"iao", "yao", "iao", "yao"}}, {{0x3127, 0x3121}, {"iu", "you", "iou", "you"}},
    {{0x3127, 0x3122}, {"ian", "yan", "ian", "yan"}}, {{0x3127, 0x3123}, {"in", "yin", "in", "yin"}},
    {{0x3127, 0x3124}, {"iang", "yang", "iang", "yang"}}, {{0x3127, 0x3125}, {"ing", "ying", "ing", "ying"}},
    {{0x3127}, {"i", "yi", "i", "yi"}},
    {{0x3128, 0x311A}, {"ua", "wa", "ua", "wa"}}, {{0x3128, 0x311B}, {"uo", "wo", "uo", "wo"}},
    {{0x3128, 0x311E}, {"uai", "wai", "uai", "wai"}}, {{0x3128, 0x311F}, {"ui", "wei", "uei", "wei"}},
    {{0x3128, 0x3122}, {"uan", "wan", "uan", "wan"}}, {{0x3128, 0x3123}, {"un", "wen", "un", "wun"}},
    {{0x3128, 0x3124}, {"uang", "wang", "uang", "wang"}}, {{0x3128, 0x3125}, {"ong", "weng", "ong", "wong"}},
    {{0x3128}, {"u", "wu", "u", "wu"}},
    {{0x3129, 0x311D}, {"\xfc" "e", "yue", "yue", "yue"}}, {{0x3129, 0x3122}, {"\xfc" "an", "yuan", "yuan", "yuan"}},
    {{0x3129, 0x3123}, {"\xfc" "n", "yun", "yun", "yun"}}, {{0x3129, 0x3125}, {"iong", "yong", "yong", "yong"}},
    {{0x3129}, {"\xfc", "yu", "yu", "yu"}},
};

static int valid(int handle) { return handle > 0 && handle <= MAX_HANDLES && used[handle]; }

int IQHDT_CreateHdl(void)
{
    for (int h = 1; h <= MAX_HANDLES; h++)
        if (!used[h]) { used[h] = 1; buffers[h][0] = 0; return h; }
    return 0;
}

void IQHDT_CloseHdl(int handle)
{
    if (valid(handle)) used[handle] = 0;
}

/* True when the table file opens; a backslash in the path is a folder separator. */
bool IQHDT_LoadTBL(int handle, const uint16_t *tblFName)
{
    char path[1024];
    size_t n = 0;
    if (!valid(handle) || tblFName == NULL) return 0;
    for (; *tblFName && n + 3 < sizeof path; tblFName++) {
        uint16_t c = *tblFName == '\\' ? '/' : *tblFName;
        if (c < 0x80) path[n++] = (char)c;
        else if (c < 0x800) { path[n++] = 0xC0 | c >> 6; path[n++] = 0x80 | (c & 0x3F); }
        else { path[n++] = 0xE0 | c >> 12; path[n++] = 0x80 | ((c >> 6) & 0x3F); path[n++] = 0x80 | (c & 0x3F); }
    }
    path[n] = 0;
    FILE *f = fopen(path, "rb");
    if (f == NULL) return 0;
    fclose(f);
    return 1;
}

void IQHDT_SetCmpIDToZYin(int handle) { (void)handle; }

/* The digit of a tone mark (ˊ 2, ˇ 3, ˋ 4, ˙ 5); 0 for any other character. */
static int tone(uint16_t c) { return c == 0x02CA ? 2 : c == 0x02C7 ? 3 : c == 0x02CB ? 4 : c == 0x02D9 ? 5 : 0; }

/* Appends a Latin-1 spelling, ü written as umlaut; gives the new length. */
static size_t put(uint16_t *out, size_t n, const char *s, uint16_t umlaut)
{
    for (; *s && n + 1 < BUF_LEN; s++) out[n++] = *s == '\xfc' ? umlaut : (unsigned char)*s;
    return n;
}

/* column 0 gives the symbols back, tone marks only withTone. Columns 1 (Hanyu) and 2 (Tongyong)
 * spell each syllable (initial, medial, final, tone mark, each optional) as a whole, withTone its
 * tone as a digit (1 with no mark); every other character comes back as it is. Hanyu writes ü
 * as u after ㄐㄑㄒ and v after ㄋㄌ; Tongyong spells ㄈㄥ fong. */
static uint16_t *convert(int handle, const uint16_t *keyin, int withTone, int column)
{
    size_t n = 0;
    if (!valid(handle)) return NULL;
    uint16_t *out = buffers[handle];
    while (keyin && *keyin && n + 1 < BUF_LEN) {
        if (column == 0) {
            if (withTone || !tone(*keyin)) out[n++] = *keyin;
            keyin++;
            continue;
        }
        uint16_t initial = *keyin >= 0x3105 && *keyin <= 0x3119 ? *keyin++ : 0;
        size_t r = 0;
        while (r < sizeof rimes / sizeof rimes[0] && !(*keyin == rimes[r].symbols[0]
               && (!rimes[r].symbols[1] || keyin[1] == rimes[r].symbols[1]))) r++;
        int found = r < sizeof rimes / sizeof rimes[0];
        if (!initial && !found) { out[n++] = *keyin++; continue; }
        if (initial) n = put(out, n, initials[column - 1][initial - 0x3105], 0xFC);
        if (found) {
            const char *spelling = rimes[r].spelling[(column - 1) * 2 + !initial];
            if (spelling == NULL) spelling = rimes[r].spelling[0];
            if (column == 2 && initial == 0x3108 && rimes[r].symbols[0] == 0x3125) spelling = "ong";
            uint16_t umlaut = initial >= 0x3110 && initial <= 0x3112 ? 'u' : initial == 0x310B || initial == 0x310C ? 'v' : 0xFC;
            n = put(out, n, spelling, umlaut);
            keyin += rimes[r].symbols[1] ? 2 : 1;
        } else if (initial >= 0x3113) n = put(out, n, column == 1 ? "i" : "ih", 0xFC);
        int digit = tone(*keyin) ? tone(*keyin++) : 1;
        if (withTone && n + 1 < BUF_LEN) out[n++] = '0' + digit;
    }
    out[n] = 0;
    return out;
}

uint16_t *IQHDT_ToZYinPtr(int handle, const uint16_t *keyin, int withTone) { return convert(handle, keyin, withTone, 0); }
uint16_t *IQHDT_ToHPinPtr(int handle, const uint16_t *keyin, int withTone) { return convert(handle, keyin, withTone, 1); }
uint16_t *IQHDT_ToTPinPtr(int handle, const uint16_t *keyin, int withTone) { return convert(handle, keyin, withTone, 2); }
