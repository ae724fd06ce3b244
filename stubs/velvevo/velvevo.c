/* Stand-in for the maker's reader SDK, VELVEVO.dll (a Windows DLL that drives the reader): the
 * public entry points that the binding in src/VELVEVO declares, built as libVELVEVO.so, which
 * Mono finds for DllImport("VELVEVO.dll") on LD_LIBRARY_PATH. No radio and no crypto: a plain
 * model of one reader with one card of each kind in its field (a MIFARE One memory of 64 sectors
 * of 4 blocks, Ultralight pages, an ISO15693 tag, SR176 and SRIX4K chips, an ISO14443-4 card).
 * Keypad keys come from the environment variable VELVEVO_KEYS, read at KbStart; button presses
 * from VELVEVO_BUTTON (one character a press), read at the first ButtonCheck.
 * Results are VELVEVO_RESULT codes; byte arrays are the caller's, sized as VELVEVO.cs says. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

enum {
    LRSUCCESS = 0, LRNOCARD = 3, LRPARAM = 5, LRACCESS = 6, LRWRITE = 8, LRINCR = 9, LRDECR = 10,
    LRPURSE = 13, LRNOTOPEN = 17, LRNOFILE = 18, LRCREATE = 23, LRUNFORMAT = 30, LRNOKBDCHAR = 32,
    LRCRDNOTOPEN = 250
};
#define EXPORT __attribute__((visibility("default")))
#define BLOCKS 256
#define BLOCK_LEN 16
#define KEY_LEN 6

/* ----- the reader */
static const uint8_t reader_serial[8] = {'V', 'V', '0', '0', '0', '0', '0', '1'};
static const uint8_t firmware[4] = {2, 1, 0, 0x0A};
static uint8_t antenna_switch = 1; /* ANTENNA_SWITCH bits of the antennas switched on */
static uint8_t default_keys[16][KEY_LEN];
static char keys[64];
static int keys_len, kb_on, button_presses = -1;
static uint8_t answer[256];
static int answer_len;

/* ----- the cards */
static const uint8_t mifare_uid[4] = {0x4D, 0x3C, 0x2B, 0x1A};
static uint8_t mifare[BLOCKS][BLOCK_LEN];
static uint8_t ultralight[16][4];
static int model_ready, card_open;

static struct {
    uint8_t uid[8], dsfid, afi, block[64][4], locked[64], afi_locked, dsfid_locked, password[4];
    int quiet, killed;
    uint8_t auto_afi, auto_mask_len, auto_mask[8];
} tag = {{0xE0, 0x07, 0x00, 0x00, 0x12, 0x34, 0x56, 0x78}, 0, 0, {{0}}, {0}, 0, 0, {0, 0, 0, 0}, 0, 0, 0, 0, {0}};

static uint8_t sr176[16][2], sr176_locked[16], srix4k[128][4];
static const uint8_t srix4k_uid[8] = {0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x33, 0xD0};
static const uint8_t st_chip_id[4] = {0x5A, 0x00, 0x00, 0x00};
static int st_selected, iso14443_4_active;

static void model_init(void)
{
    int b, i;
    if (model_ready)
        return;
    model_ready = 1;
    memset(default_keys, 0xFF, sizeof default_keys);
    memcpy(mifare[0], mifare_uid, 4);
    mifare[0][4] = mifare_uid[0] ^ mifare_uid[1] ^ mifare_uid[2] ^ mifare_uid[3];
    for (b = 3; b < BLOCKS; b += 4) {
        static const uint8_t access[4] = {0xFF, 0x07, 0x80, 0x69};
        memset(mifare[b], 0xFF, BLOCK_LEN);
        memcpy(mifare[b] + 6, access, 4);
    }
    memcpy(ultralight[0], mifare_uid, 4);
    for (i = 0; i < 64; i++)
        tag.block[i][0] = (uint8_t)i;
}

static void keep_answer(const uint8_t *data, int len, uint8_t *grl)
{
    memcpy(answer, data, len);
    answer_len = len;
    *grl = (uint8_t)len;
}

/* ----- MIFARE One: keys, blocks, value blocks */
static int trailer_of(int block) { return block | 3; }

static int mifare_open_sector(int key_type, int use_default, int default_index, int block, const uint8_t *key)
{
    const uint8_t *trailer;
    model_init();
    if (!card_open)
        return LRCRDNOTOPEN;
    if (block < 0 || block >= BLOCKS || key_type > 1 || default_index > 15)
        return LRPARAM;
    if (use_default)
        key = default_keys[default_index];
    trailer = mifare[trailer_of(block)];
    return memcmp(key, key_type ? trailer + 10 : trailer, KEY_LEN) ? LRACCESS : LRSUCCESS;
}

static int read_value(int block, uint32_t *value)
{
    const uint8_t *b = mifare[block];
    int i;
    for (i = 0; i < 4; i++)
        if (b[i] != b[i + 8] || (b[i] ^ b[i + 4]) != 0xFF)
            return LRPURSE;
    if ((b[12] ^ b[13]) != 0xFF || (b[14] ^ b[15]) != 0xFF)
        return LRPURSE;
    memcpy(value, b, 4);
    return LRSUCCESS;
}

static void write_value(int block, uint32_t value)
{
    uint8_t *b = mifare[block];
    int i;
    memcpy(b, &value, 4);
    memcpy(b + 8, &value, 4);
    for (i = 0; i < 4; i++)
        b[i + 4] = (uint8_t)~b[i];
    b[12] = b[14] = (uint8_t)block;
    b[13] = b[15] = (uint8_t)~block;
}

static int data_block(int block) { return block != 0 && (block & 3) != 3; }

EXPORT int VELVEVO_OpenCard(uint8_t port, uint8_t auto_find, uint8_t *uid, uint8_t *atqa, uint8_t *sak)
{
    model_init();
    card_open = 1;
    uid[0] = 4;
    memcpy(uid + 1, mifare_uid, 4);
    atqa[0] = 2, atqa[1] = 0x04, atqa[2] = 0x00;
    sak[0] = 1, sak[1] = 0x08;
    return LRSUCCESS;
}

EXPORT int VELVEVO_CloseCard(uint8_t port)
{
    card_open = 0;
    return LRSUCCESS;
}

EXPORT int VELVEVO_GetUID(uint8_t port, uint8_t *uid)
{
    if (!card_open)
        return LRCRDNOTOPEN;
    uid[0] = 4;
    memcpy(uid + 1, mifare_uid, 4);
    return LRSUCCESS;
}

EXPORT int VELVEVO_ReadMifareOneBlock(uint8_t port, int key_type, int use_default, uint8_t index, uint8_t block, const uint8_t *key, uint8_t *data)
{
    int r = mifare_open_sector(key_type, use_default, index, block, key);
    if (r == LRSUCCESS)
        memcpy(data, mifare[block], BLOCK_LEN);
    return r;
}

EXPORT int VELVEVO_ReadMifareOneSector(uint8_t port, int key_type, int use_default, uint8_t index, uint8_t sector, const uint8_t *key, uint8_t *data)
{
    int r = sector >= BLOCKS / 4 ? LRPARAM : mifare_open_sector(key_type, use_default, index, sector * 4, key);
    if (r == LRSUCCESS)
        memcpy(data, mifare[sector * 4], 4 * BLOCK_LEN);
    return r;
}

EXPORT int VELVEVO_WriteMifareOneBlock(uint8_t port, int key_type, int use_default, uint8_t index, uint8_t block, const uint8_t *key, const uint8_t *data)
{
    int r = mifare_open_sector(key_type, use_default, index, block, key);
    if (r == LRSUCCESS && block == 0)
        r = LRWRITE;
    if (r == LRSUCCESS)
        memcpy(mifare[block], data, BLOCK_LEN);
    return r;
}

EXPORT int VELVEVO_PurseInit(uint8_t port, int key_type, int use_default, uint8_t index, uint8_t block, const uint8_t *key, const uint32_t *value)
{
    int r = data_block(block) ? mifare_open_sector(key_type, use_default, index, block, key) : LRPARAM;
    if (r == LRSUCCESS)
        write_value(block, *value);
    return r;
}

EXPORT int VELVEVO_PurseRead(uint8_t port, int key_type, int use_default, uint8_t index, uint8_t block, const uint8_t *key, uint32_t *value)
{
    int r = data_block(block) ? mifare_open_sector(key_type, use_default, index, block, key) : LRPARAM;
    return r == LRSUCCESS ? read_value(block, value) : r;
}

static int purse_change(int key_type, int use_default, int index, int block, const uint8_t *key, int64_t change)
{
    uint32_t value;
    int r = data_block(block) ? mifare_open_sector(key_type, use_default, index, block, key) : LRPARAM;
    if (r == LRSUCCESS)
        r = read_value(block, &value);
    if (r != LRSUCCESS)
        return r;
    if ((int64_t)value + change < 0)
        return LRDECR;
    if ((int64_t)value + change > UINT32_MAX)
        return LRINCR;
    write_value(block, (uint32_t)(value + change));
    return LRSUCCESS;
}

EXPORT int VELVEVO_PurseInc(uint8_t port, int key_type, int use_default, uint8_t index, uint8_t block, const uint8_t *key, const uint32_t *amount)
{
    return purse_change(key_type, use_default, index, block, key, *amount);
}

EXPORT int VELVEVO_PurseDec(uint8_t port, int key_type, int use_default, uint8_t index, uint8_t block, const uint8_t *key, const uint32_t *amount)
{
    return purse_change(key_type, use_default, index, block, key, -(int64_t)*amount);
}

EXPORT int VELVEVO_PurseBackup(uint8_t port, int key_type, int use_default, uint8_t index, uint8_t src, uint8_t dest, const uint8_t *key)
{
    uint32_t value;
    int r = data_block(src) && data_block(dest) && src / 4 == dest / 4
        ? mifare_open_sector(key_type, use_default, index, src, key) : LRPARAM;
    if (r == LRSUCCESS)
        r = read_value(src, &value);
    if (r == LRSUCCESS)
        write_value(dest, value);
    return r;
}

EXPORT int VELVEVO_KeyChange(uint8_t port, int key_type, int use_default, uint8_t index, uint8_t sector, const uint8_t *key, const uint8_t *data)
{
    int r = sector >= BLOCKS / 4 ? LRPARAM : mifare_open_sector(key_type, use_default, index, sector * 4, key);
    if (r == LRSUCCESS)
        memcpy(mifare[sector * 4 + 3], data, BLOCK_LEN);
    return r;
}

EXPORT int VELVEVO_WriteDefaultKey(uint8_t port, uint8_t index, const uint8_t *key)
{
    model_init();
    if (index > 15)
        return LRPARAM;
    memcpy(default_keys[index], key, KEY_LEN);
    return LRSUCCESS;
}

EXPORT int VELVEVO_ReadUltraLight(uint8_t port, uint8_t page, uint8_t *data)
{
    int i;
    if (!card_open)
        return LRCRDNOTOPEN;
    if (page >= 16)
        return LRPARAM;
    for (i = 0; i < 4; i++)
        memcpy(data + i * 4, ultralight[(page + i) % 16], 4);
    return LRSUCCESS;
}

EXPORT int VELVEVO_WriteUltraLight(uint8_t port, uint8_t page, const uint8_t *data)
{
    if (!card_open)
        return LRCRDNOTOPEN;
    if (page < 2 || page >= 16)
        return LRPARAM;
    memcpy(ultralight[page], data, 4);
    return LRSUCCESS;
}

EXPORT int VELVEVO_MifareAutoRequest4Antennas(uint8_t port, uint8_t *grl)
{
    uint8_t found[7] = {antenna_switch, 0x04, 0x00};
    if (!antenna_switch)
        return LRNOCARD;
    memcpy(found + 3, mifare_uid, 4);
    keep_answer(found, sizeof found, grl);
    return LRSUCCESS;
}

/* ----- reader control */
EXPORT int VELVEVO_ReaderInfo(uint8_t port, uint8_t *serial, uint8_t *fw)
{
    memcpy(serial, reader_serial, sizeof reader_serial);
    memcpy(fw, firmware, sizeof firmware);
    return LRSUCCESS;
}

/* LEDs and beeper: every DEVICE_CONTROL map is valid, and there is nothing here to light. */
EXPORT int VELVEVO_DeviceControl(uint8_t port, int type) { return LRSUCCESS; }

EXPORT int VELVEVO_DeviceBlinkControl(uint8_t port, int type, uint8_t red, uint8_t green, uint8_t yellow, uint8_t sound)
{
    return LRSUCCESS;
}

EXPORT int VELVEVO_AntennaControl(uint8_t port, int select)
{
    return select & ~(0x01 | 0x08 | 0x10) ? LRPARAM : LRSUCCESS;
}

EXPORT int VELVEVO_AntennaAmount(uint8_t port, uint8_t antennas)
{
    if (antennas & ~0x0F)
        return LRPARAM;
    antenna_switch = antennas;
    return LRSUCCESS;
}

EXPORT int VELVEVO_ReadModuleType(uint8_t port, int *type)
{
    *type = 3; /* MODULE_TYPE_RC632 */
    return LRSUCCESS;
}

EXPORT int VELVEVO_WorkingType(uint8_t port, int type)
{
    return type != 0x41 && type != 0x42 && type != 0x31 && type != 0x73 ? LRPARAM : LRSUCCESS;
}

EXPORT int VELVEVO_ButtonCheck(uint8_t port, uint8_t *status)
{
    if (button_presses < 0) {
        const char *presses = getenv("VELVEVO_BUTTON");
        button_presses = presses ? (int)strlen(presses) : 0;
    }
    *status = button_presses > 0 ? 0x00 : 0x01;
    if (button_presses > 0)
        button_presses--;
    return LRSUCCESS;
}

EXPORT int VELVEVO_KbStart(uint8_t port)
{
    const char *queued = getenv("VELVEVO_KEYS");
    kb_on = 1;
    keys_len = 0;
    if (queued) {
        keys_len = (int)strlen(queued) < (int)sizeof keys ? (int)strlen(queued) : (int)sizeof keys;
        memcpy(keys, queued, keys_len);
    }
    return LRSUCCESS;
}

EXPORT int VELVEVO_KbStop(uint8_t port)
{
    kb_on = 0;
    return LRSUCCESS;
}

/* pu8Kb: the number of keys, then the keys, at most KB_LEN bytes in all. */
EXPORT int VELVEVO_KbRead(uint8_t port, uint8_t *kb)
{
    int n;
    if (!kb_on)
        return LRNOTOPEN;
    n = keys_len < 7 ? keys_len : 7;
    kb[0] = (uint8_t)n;
    if (!n)
        return LRNOKBDCHAR;
    memcpy(kb + 1, keys, n);
    memmove(keys, keys + n, keys_len - n);
    keys_len -= n;
    return LRSUCCESS;
}

EXPORT int VELVEVO_GetReturnData(uint8_t port, uint8_t index)
{
    return index < answer_len ? answer[index] : 0;
}

/* Copies the kept answer from byte u8Indx on into pu8Data at u8Offset. */
EXPORT int VELVEVO_GetReturnDataArray(uint8_t port, uint8_t index, uint8_t offset, uint8_t *data)
{
    if (index >= answer_len)
        return LRPARAM;
    memcpy(data + offset, answer + index, answer_len - index);
    return LRSUCCESS;
}

/* ----- ISO15693 tag. Flag bit 0x10 addresses the tag by its UID (in an inventory: compares the AFI).
 * A killed tag answers nothing. */
static int tag_reached(int flag, const uint8_t *uid)
{
    model_init();
    if (tag.killed)
        return LRNOCARD;
    if (flag & 0x10)
        return memcmp(uid, tag.uid, 8) ? LRNOCARD : LRSUCCESS;
    return tag.quiet ? LRNOCARD : LRSUCCESS;
}

static int mask_matches(int afi, int mask_len, const uint8_t *mask)
{
    int bit;
    if (afi && afi != tag.afi)
        return 0;
    for (bit = 0; bit < mask_len && bit < 64; bit++)
        if (((mask[bit / 8] ^ tag.uid[bit / 8]) >> (bit % 8)) & 1)
            return 0;
    return 1;
}

EXPORT int VELVEVO_ISO15693Inventory(uint8_t port, uint8_t flag, uint8_t afi, uint8_t mask_len, const uint8_t *mask, uint8_t *dsfid, uint8_t *uid)
{
    if (tag_reached(0, NULL) != LRSUCCESS || !mask_matches(flag & 0x10 ? afi : 0, mask_len, mask))
        return LRNOCARD;
    *dsfid = tag.dsfid;
    uid[0] = 8;
    memcpy(uid + 1, tag.uid, 8);
    return LRSUCCESS;
}

EXPORT int VELVEVO_ISO15693StayQuiet(uint8_t port, uint8_t flag, const uint8_t *uid)
{
    int r = tag_reached(flag | 0x10, uid);
    if (r == LRSUCCESS)
        tag.quiet = 1;
    return r;
}

EXPORT int VELVEVO_ISO15693Select(uint8_t port, uint8_t flag, const uint8_t *uid)
{
    int r = tag_reached(flag | 0x10, uid);
    if (r == LRSUCCESS)
        tag.quiet = 0;
    return r;
}

EXPORT int VELVEVO_ISO15693Reset2Ready(uint8_t port, uint8_t flag, const uint8_t *uid)
{
    return VELVEVO_ISO15693Select(port, flag, uid);
}

EXPORT int VELVEVO_ISO15693Read(uint8_t port, uint8_t flag, const uint8_t *uid, uint8_t start, uint8_t count, uint8_t *data)
{
    int r = tag_reached(flag, uid);
    if (r == LRSUCCESS && start + count > 64)
        r = LRPARAM;
    if (r == LRSUCCESS)
        memcpy(data, tag.block[start], count * 4);
    return r;
}

EXPORT int VELVEVO_ISO15693Write(uint8_t port, uint8_t flag, const uint8_t *uid, uint8_t block, const uint8_t *data)
{
    int r = tag_reached(flag, uid);
    if (r == LRSUCCESS && block >= 64)
        r = LRPARAM;
    if (r == LRSUCCESS && tag.locked[block])
        r = LRWRITE;
    if (r == LRSUCCESS)
        memcpy(tag.block[block], data, 4);
    return r;
}

EXPORT int VELVEVO_ISO15693LockBlock(uint8_t port, uint8_t flag, const uint8_t *uid, uint8_t block)
{
    int r = tag_reached(flag, uid);
    if (r == LRSUCCESS && block >= 64)
        r = LRPARAM;
    if (r == LRSUCCESS)
        tag.locked[block] = 1;
    return r;
}

static int write_locked_byte(int flag, const uint8_t *uid, uint8_t *field, uint8_t *locked, int value, int lock)
{
    int r = tag_reached(flag, uid);
    if (r == LRSUCCESS && *locked)
        r = LRWRITE;
    if (r == LRSUCCESS && lock)
        *locked = 1;
    else if (r == LRSUCCESS)
        *field = (uint8_t)value;
    return r;
}

EXPORT int VELVEVO_ISO15693WriteAfi(uint8_t port, uint8_t flag, const uint8_t *uid, uint8_t afi)
{
    return write_locked_byte(flag, uid, &tag.afi, &tag.afi_locked, afi, 0);
}

EXPORT int VELVEVO_ISO15693LockAfi(uint8_t port, uint8_t flag, const uint8_t *uid)
{
    return write_locked_byte(flag, uid, &tag.afi, &tag.afi_locked, 0, 1);
}

EXPORT int VELVEVO_ISO15693WriteDsfid(uint8_t port, uint8_t flag, const uint8_t *uid, uint8_t dsfid)
{
    return write_locked_byte(flag, uid, &tag.dsfid, &tag.dsfid_locked, dsfid, 0);
}

EXPORT int VELVEVO_ISO15693LockDsfid(uint8_t port, uint8_t flag, const uint8_t *uid)
{
    return write_locked_byte(flag, uid, &tag.dsfid, &tag.dsfid_locked, 0, 1);
}

/* ISO15693_SYSINF_LEN bytes: info flags, UID, DSFID, AFI, blocks - 1, block size - 1, IC reference. */
EXPORT int VELVEVO_ISO15693GetSysInf(uint8_t port, uint8_t flag, const uint8_t *uid, uint8_t *info)
{
    int r = tag_reached(flag, uid);
    if (r != LRSUCCESS)
        return r;
    info[0] = 0x0F;
    memcpy(info + 1, tag.uid, 8);
    info[9] = tag.dsfid, info[10] = tag.afi, info[11] = 63, info[12] = 3, info[13] = 0x01;
    return LRSUCCESS;
}

EXPORT int VELVEVO_ISO15693GetBlockSecurity(uint8_t port, uint8_t flag, const uint8_t *uid, uint8_t start, uint8_t count, uint8_t *security)
{
    int r = tag_reached(flag, uid);
    if (r == LRSUCCESS && start + count > 64)
        r = LRPARAM;
    if (r == LRSUCCESS)
        memcpy(security, tag.locked + start, count);
    return r;
}

EXPORT int VELVEVO_ISO15693AutoInventoryParam(uint8_t port, uint8_t flag, uint8_t afi, uint8_t mask_len, const uint8_t *mask)
{
    if (mask_len > 64)
        return LRPARAM;
    tag.auto_afi = flag & 0x10 ? afi : 0;
    tag.auto_mask_len = mask_len;
    memcpy(tag.auto_mask, mask, (mask_len + 7) / 8);
    return LRSUCCESS;
}

/* The answer kept: for each antenna switched on that sees the tag, the antenna bit and the UID. */
EXPORT int VELVEVO_ISO15693AutoInventory4Antennas(uint8_t port, uint8_t *grl)
{
    uint8_t found[36];
    int n = 0, antenna;
    if (tag_reached(0, NULL) != LRSUCCESS || !mask_matches(tag.auto_afi, tag.auto_mask_len, tag.auto_mask))
        return LRNOCARD;
    for (antenna = 1; antenna <= 8; antenna <<= 1) {
        if (antenna_switch & antenna) {
            found[n++] = (uint8_t)antenna;
            memcpy(found + n, tag.uid, 8);
            n += 8;
        }
    }
    if (!n)
        return LRNOCARD;
    keep_answer(found, n, grl);
    return LRSUCCESS;
}

/* ----- TI forms of the ISO15693 calls, on the same tag, with its 4-byte password. */
EXPORT int TI_ISO15693Inventory(uint8_t port, uint8_t afi, uint8_t mask_len, const uint8_t *mask, uint8_t *dsfid, uint8_t *uid)
{
    uint8_t with_len[9];
    int r = VELVEVO_ISO15693Inventory(port, 0x10, afi, mask_len, mask, dsfid, with_len);
    if (r == LRSUCCESS)
        memcpy(uid, with_len + 1, 8);
    return r;
}

EXPORT int TI_ISO15693StayQuiet(uint8_t port)
{
    return VELVEVO_ISO15693StayQuiet(port, 0, tag.uid);
}

EXPORT int TI_ISO15693Read(uint8_t port, uint8_t start, uint8_t count, uint8_t *data)
{
    return VELVEVO_ISO15693Read(port, 0x10, tag.uid, start, count, data);
}

EXPORT int TI_ISO15693Write(uint8_t port, uint8_t block, const uint8_t *data)
{
    return VELVEVO_ISO15693Write(port, 0x10, tag.uid, block, data);
}

EXPORT int TI_ISO15693LockBlock(uint8_t port, uint8_t block)
{
    return VELVEVO_ISO15693LockBlock(port, 0x10, tag.uid, block);
}

EXPORT int TI_ISO15693Kill(uint8_t port, const uint8_t *password)
{
    if (tag_reached(0x10, tag.uid) != LRSUCCESS)
        return LRNOCARD;
    if (memcmp(password, tag.password, 4))
        return LRACCESS;
    tag.killed = 1;
    return LRSUCCESS;
}

/* Writes the 4 bytes pcu8NewCardPassword into the block, once the tag's password is given. */
EXPORT int TI_ISO15693WriteSingleBlockPwd(uint8_t port, const uint8_t *password, uint8_t block, const uint8_t *data)
{
    if (tag_reached(0x10, tag.uid) != LRSUCCESS)
        return LRNOCARD;
    if (memcmp(password, tag.password, 4))
        return LRACCESS;
    return TI_ISO15693Write(port, block, data);
}

/* ----- ISO14443-4 cards. The card answers a COS command with its data and 90 00. */
EXPORT int VELVEVO_ISO14443A4Reset(uint8_t port, uint8_t *grl)
{
    uint8_t info[7] = {0};
    memcpy(info, mifare_uid, 4);
    info[4] = 0x04, info[5] = 0x00, info[6] = 0x20; /* ATQA, SAK: ISO14443-4 */
    iso14443_4_active = 1;
    keep_answer(info, sizeof info, grl);
    return LRSUCCESS;
}

EXPORT int VELVEVO_ISO14443B4Reset(uint8_t port, int find_type, uint8_t slot, uint8_t afi, uint8_t *grl)
{
    uint8_t atqb[12] = {0x50, 0x4D, 0x3C, 0x2B, 0x1A, 0x00, 0x00, 0x00, 0x00, 0x00, 0x71, 0x71};
    if (find_type == 1 && afi && afi != atqb[5])
        return LRNOCARD;
    iso14443_4_active = 1;
    keep_answer(atqb, sizeof atqb, grl);
    return LRSUCCESS;
}

EXPORT int VELVEVO_ISO14443AB4COS(uint8_t port, const uint8_t *cmd, uint8_t len, uint8_t *grl)
{
    uint8_t reply[258];
    int n = len > 5 ? len - 5 : 0; /* the data after CLA, INS, P1, P2 and Lc */
    if (!iso14443_4_active)
        return LRNOCARD;
    if (len < 4)
        return LRPARAM;
    memcpy(reply, cmd + 5, n);
    reply[n] = 0x90;
    reply[n + 1] = 0x00;
    keep_answer(reply, n + 2, grl);
    return LRSUCCESS;
}

/* ----- ST chips: SR176 (2-byte blocks, lockable) and SRIX4K (4-byte blocks), after STCardSelect. */
EXPORT int VELVEVO_STCardSelect(uint8_t port, uint8_t *id)
{
    memcpy(id, st_chip_id, 4);
    st_selected = 1;
    return LRSUCCESS;
}

EXPORT int VELVEVO_STCardIntoDeactive(uint8_t port)
{
    st_selected = 0;
    return LRSUCCESS;
}

/* An ST chip's block: the chip selected and the block one of its count. */
static int st_block(int block, int count)
{
    if (!st_selected)
        return LRNOCARD;
    return block < count ? LRSUCCESS : LRPARAM;
}

EXPORT int VELVEVO_SR176ReadBlock(uint8_t port, uint8_t block, uint8_t *data)
{
    int r = st_block(block, 16);
    if (r == LRSUCCESS)
        memcpy(data, sr176[block], 2);
    return r;
}

EXPORT int VELVEVO_SR176WriteBlock(uint8_t port, uint8_t block, const uint8_t *data)
{
    int r = st_block(block, 16);
    if (r == LRSUCCESS && sr176_locked[block])
        r = LRWRITE;
    if (r == LRSUCCESS)
        memcpy(sr176[block], data, 2);
    return r;
}

EXPORT int VELVEVO_SR176LockBlock(uint8_t port, uint8_t block)
{
    int r = st_block(block, 16);
    if (r == LRSUCCESS)
        sr176_locked[block] = 1;
    return r;
}

EXPORT int VELVEVO_SRIX4KReadBlock(uint8_t port, uint8_t block, uint8_t *data)
{
    int r = st_block(block, 128);
    if (r == LRSUCCESS)
        memcpy(data, srix4k[block], 4);
    return r;
}

EXPORT int VELVEVO_SRIX4KWriteBlock(uint8_t port, uint8_t block, const uint8_t *data)
{
    int r = st_block(block, 128);
    if (r == LRSUCCESS)
        memcpy(srix4k[block], data, 4);
    return r;
}

EXPORT int VELVEVO_SRIX4KAuth(uint8_t port, const uint8_t *auth)
{
    return st_selected ? LRSUCCESS : LRNOCARD;
}

EXPORT int VELVEVO_SRIX4KReadUID(uint8_t port, uint8_t *uid)
{
    if (!st_selected)
        return LRNOCARD;
    memcpy(uid, srix4k_uid, 8);
    return LRSUCCESS;
}

/* ----- RDINTv2: card files and purses by MAID, in the same MIFARE One memory.
 * A formatted card has an application directory: sector 0 (blocks 1 and 2, after two header
 * bytes) holds a MAID (code, cluster) for each of sectors 1 to 15, sector 16 (blocks 64 to 66)
 * one for each of sectors 17 to 39; a free sector's entry is 00 00. The GPB C1 in sector 0's
 * trailer marks the card formatted. A file is the data blocks (three a sector) of the sectors
 * whose entry is its MAID, in order. The reader's key file (LoadKeyFile, password "0000") holds
 * the card keys: FF FF FF FF FF FF for the directory and for the files. */
typedef struct { uint8_t code, cluster; } maid_t;

static const uint16_t key_file_password[] = {'0', '0', '0', '0', 0};
static const uint8_t file_key[KEY_LEN] = {0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF};
static int key_file_loaded;

static uint8_t *dir_entry(int sector)
{
    int offset, base;
    if (sector >= 1 && sector <= 15)
        offset = 2 + (sector - 1) * 2, base = 1;
    else if (sector >= 17 && sector <= 39)
        offset = 2 + (sector - 17) * 2, base = 64;
    else
        return NULL;
    return &mifare[base + offset / 16][offset % 16];
}

static int formatted(void) { return mifare[3][9] == 0xC1; }

static int maid_is(int sector, const maid_t *maid)
{
    const uint8_t *e = dir_entry(sector);
    return e && (maid ? e[0] == maid->code && e[1] == maid->cluster : !e[0] && !e[1]);
}

static int key_opens(int key_type, const uint8_t *key, int sector)
{
    const uint8_t *trailer = mifare[sector * 4 + 3];
    return !memcmp(key, key_type ? trailer + 10 : trailer, KEY_LEN);
}

/* The n-th block of a file, or -1. */
static int file_block(const maid_t *maid, int n)
{
    int sector;
    for (sector = 1; sector <= 39 && n >= 0; sector++) {
        if (maid_is(sector, maid)) {
            if (n < 3)
                return sector * 4 + n;
            n -= 3;
        }
    }
    return -1;
}

/* A call on files: card open, card formatted, the directory key and (with a MAID) the file's. */
static int files_ready(int mad_type, const uint8_t *mad_key, int key_type, const uint8_t *key, const maid_t *maid)
{
    int sector, found = 0;
    model_init();
    if (!card_open)
        return LRCRDNOTOPEN;
    if (!formatted())
        return LRUNFORMAT;
    if (!mad_key || !key_opens(mad_type, mad_key, 0))
        return LRACCESS;
    for (sector = 1; maid && sector <= 39; sector++) {
        if (maid_is(sector, maid)) {
            found = 1;
            if (!key || !key_opens(key_type, key, sector))
                return LRACCESS;
        }
    }
    return maid && !found ? LRNOFILE : LRSUCCESS;
}

static const uint8_t *loaded_key(void) { return key_file_loaded ? file_key : NULL; }

static int move_blocks(int write, int (*block_of)(const maid_t *, int), const maid_t *maid, int start, int count, uint8_t *data, uint8_t *moved)
{
    int i, block;
    *moved = 0;
    for (i = 0; i < count; i++) {
        block = block_of(maid, start + i);
        if (block < 0 || (write && !data_block(block)))
            break;
        if (write)
            memcpy(mifare[block], data + i * BLOCK_LEN, BLOCK_LEN);
        else
            memcpy(data + i * BLOCK_LEN, mifare[block], BLOCK_LEN);
        (*moved)++;
    }
    return *moved || !count ? LRSUCCESS : (write ? LRWRITE : LRPARAM);
}

static int card_block(const maid_t *maid, int n) { return n < BLOCKS ? n : -1; }

/* A block of the card that lies in one of the MAID's sectors. */
static int maid_block(const maid_t *maid, int n)
{
    return n < BLOCKS && data_block(n) && maid_is(n / 4, maid) ? n : -1;
}

static int keys_for_blocks(int key_type, const uint8_t *key, int start, int count)
{
    int block;
    model_init();
    if (!card_open)
        return LRCRDNOTOPEN;
    if (!key)
        return LRACCESS;
    for (block = start; block < start + count && block < BLOCKS; block++)
        if (!key_opens(key_type, key, block / 4))
            return LRACCESS;
    return LRSUCCESS;
}

static int purse_by(int (*block_of)(const maid_t *, int), const maid_t *maid, int n, int64_t change, uint32_t *value)
{
    int block = block_of(maid, n), r;
    uint32_t current;
    if (block < 0)
        return LRPARAM;
    r = read_value(block, &current);
    if (r != LRSUCCESS)
        return r;
    if ((int64_t)current + change < 0)
        return LRDECR;
    if ((int64_t)current + change > UINT32_MAX)
        return LRINCR;
    if (change)
        write_value(block, (uint32_t)(current + change));
    if (value)
        *value = (uint32_t)(current + change);
    return LRSUCCESS;
}

static int backup_by(int (*block_of)(const maid_t *, int), const maid_t *maid, int src, int dest)
{
    uint32_t value;
    int r = purse_by(block_of, maid, src, 0, &value), block = block_of(maid, dest);
    if (r == LRSUCCESS && block < 0)
        r = LRPARAM;
    if (r == LRSUCCESS)
        write_value(block, value);
    return r;
}

static const uint8_t *common_key(int type)
{
    static const uint8_t key_ab[KEY_LEN] = {0xAB, 0xAB, 0xAB, 0xAB, 0xAB, 0xAB};
    return type ? key_ab : file_key;
}

static int add_file(int common, const maid_t *maid, int only_sector, int blocks, const uint8_t *content, const uint32_t *purse)
{
    int sector, needed = (blocks + 2) / 3, claimed = 0, i;
    int r = files_ready(0, common_key(common), 0, NULL, NULL);
    if (r != LRSUCCESS)
        return r;
    if (blocks < 1 || (!maid->code && !maid->cluster))
        return LRPARAM;
    if (file_block(maid, 0) >= 0)
        return LRCREATE;
    for (sector = 1; sector <= 39; sector++)
        if (maid_is(sector, NULL) && (!only_sector || sector == only_sector) && key_opens(0, common_key(common), sector))
            claimed++;
    if (claimed < needed)
        return LRCREATE;
    for (sector = 1; sector <= 39 && needed; sector++) {
        if (maid_is(sector, NULL) && (!only_sector || sector == only_sector) && key_opens(0, common_key(common), sector)) {
            dir_entry(sector)[0] = maid->code;
            dir_entry(sector)[1] = maid->cluster;
            memset(mifare[sector * 4], 0, 3 * BLOCK_LEN);
            needed--;
        }
    }
    for (i = 0; content && i < blocks; i++)
        memcpy(mifare[file_block(maid, i)], content + i * BLOCK_LEN, BLOCK_LEN);
    if (purse)
        write_value(file_block(maid, blocks - 1), *purse);
    return LRSUCCESS;
}

static int delete_file(int common, const maid_t *maid, int only_sector)
{
    int sector, found = 0;
    int r = files_ready(0, common_key(common), 0, NULL, NULL);
    if (r != LRSUCCESS)
        return r;
    for (sector = 1; sector <= 39; sector++) {
        if ((maid ? maid_is(sector, maid) : !maid_is(sector, NULL) && dir_entry(sector))
                && (!only_sector || sector == only_sector)) {
            memset(dir_entry(sector), 0, 2);
            memset(mifare[sector * 4], 0, 3 * BLOCK_LEN);
            found = 1;
        }
    }
    return maid && !found ? LRNOFILE : LRSUCCESS;
}

EXPORT int RDINTv2_AntennaControl(uint8_t port, int select) { return VELVEVO_AntennaControl(port, select); }

EXPORT int RDINTv2_AntennaSelect(uint8_t port, uint8_t antenna, int on)
{
    if (antenna < 1 || antenna > 4)
        return LRPARAM;
    antenna_switch = on ? antenna_switch | 1 << (antenna - 1) : antenna_switch & ~(1 << (antenna - 1));
    return LRSUCCESS;
}

EXPORT int RDINTv2_DeviceControl(uint8_t port, int map) { return VELVEVO_DeviceControl(port, map); }

EXPORT int RDINTv2_DeviceBlinkControl(uint8_t port, int map, uint8_t duration)
{
    return VELVEVO_DeviceBlinkControl(port, map, duration, duration, duration, duration);
}

EXPORT int RDINTv2_OpenCardReverse(uint8_t port, uint32_t *serial, int reverse)
{
    uint8_t uid[11], atqa[3], sak[2];
    VELVEVO_OpenCard(port, 1, uid, atqa, sak);
    *serial = reverse ? (uint32_t)uid[1] << 24 | uid[2] << 16 | uid[3] << 8 | uid[4]
                      : (uint32_t)uid[4] << 24 | uid[3] << 16 | uid[2] << 8 | uid[1];
    return LRSUCCESS;
}

EXPORT int RDINTv2_OpenCard(uint8_t port, uint32_t *serial) { return RDINTv2_OpenCardReverse(port, serial, 0); }

EXPORT int RDINTv2_CloseCard(uint8_t port) { return VELVEVO_CloseCard(port); }

EXPORT int RDINTv2_LoadKeyFileW(uint8_t port, const uint16_t *password)
{
    int i;
    for (i = 0; key_file_password[i] && password[i] == key_file_password[i]; i++)
        ;
    if (key_file_password[i] || password[i])
        return LRACCESS;
    key_file_loaded = 1;
    return LRSUCCESS;
}

EXPORT int RDINTv2_DeleteKeyFile(uint8_t port)
{
    key_file_loaded = 0;
    return LRSUCCESS;
}

EXPORT int RDINTv2_FormatCard(uint8_t port, int common)
{
    model_init();
    if (!card_open)
        return LRCRDNOTOPEN;
    if (!key_opens(0, common_key(common), 0) || !key_opens(0, common_key(common), 16))
        return LRACCESS;
    memset(mifare[1], 0, 2 * BLOCK_LEN);
    memset(mifare[64], 0, 3 * BLOCK_LEN);
    mifare[1][1] = mifare[64][1] = 0x01;
    mifare[3][9] = mifare[67][9] = 0xC1;
    return LRSUCCESS;
}

EXPORT int RDINTv2_UnformatCard(uint8_t port, int common, int delete_all)
{
    int r = delete_all ? delete_file(common, NULL, 0) : files_ready(0, common_key(common), 0, NULL, NULL);
    if (r != LRSUCCESS)
        return r;
    memset(mifare[1], 0, 2 * BLOCK_LEN);
    memset(mifare[64], 0, 3 * BLOCK_LEN);
    mifare[3][9] = mifare[67][9] = 0x69;
    return LRSUCCESS;
}

/* pMadS50 and pMadS70: the first MAID in sectors 1 to 15 and in sectors 17 to 39, 00 00 if none. */
static int read_dir(int mad_type, const uint8_t *mad_key, maid_t *s50, maid_t *s70)
{
    int sector, r = files_ready(mad_type, mad_key, 0, NULL, NULL);
    if (r != LRSUCCESS)
        return r;
    memset(s50, 0, sizeof *s50);
    memset(s70, 0, sizeof *s70);
    for (sector = 39; sector >= 1; sector--)
        if (!maid_is(sector, NULL) && dir_entry(sector))
            memcpy(sector < 16 ? s50 : s70, dir_entry(sector), 2);
    return LRSUCCESS;
}

EXPORT int RDINTv2_ReadCardDir(uint8_t port, maid_t *s50, maid_t *s70) { return read_dir(0, loaded_key(), s50, s70); }

EXPORT int RDINTv2_NS_ReadCardDir(uint8_t port, int mad_type, const uint8_t *mad_key, maid_t *s50, maid_t *s70)
{
    return read_dir(mad_type, mad_key, s50, s70);
}

#define FILE_CALL(mad_type, mad_key, type, key, maid, call) \
    int r = files_ready(mad_type, mad_key, type, key, maid); \
    return r == LRSUCCESS ? (call) : r

EXPORT int RDINTv2_ReadCardFile(uint8_t port, const maid_t *maid, uint8_t start, uint8_t count, uint8_t *read, uint8_t *data)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, move_blocks(0, file_block, maid, start, count, data, read));
}

EXPORT int RDINTv2_WriteCardFile(uint8_t port, const maid_t *maid, uint8_t start, uint8_t *data, uint8_t count, uint8_t *written)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, move_blocks(1, file_block, maid, start, count, data, written));
}

EXPORT int RDINTv2_ReadCardByMAID(uint8_t port, const maid_t *maid, uint8_t start, uint8_t count, uint8_t *read, uint8_t *data)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, move_blocks(0, maid_block, maid, start, count, data, read));
}

EXPORT int RDINTv2_WriteCardByMAID(uint8_t port, const maid_t *maid, uint8_t start, uint8_t *data, uint8_t count, uint8_t *written)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, move_blocks(1, maid_block, maid, start, count, data, written));
}

EXPORT int RDINTv2_NS_ReadCardFile(uint8_t port, int mad_type, const uint8_t *mad_key, int type, const uint8_t *key,
                                   const maid_t *maid, uint8_t start, uint8_t count, uint8_t *read, uint8_t *data)
{
    FILE_CALL(mad_type, mad_key, type, key, maid, move_blocks(0, file_block, maid, start, count, data, read));
}

EXPORT int RDINTv2_NS_WriteCardFile(uint8_t port, int mad_type, const uint8_t *mad_key, int type, const uint8_t *key,
                                    const maid_t *maid, uint8_t start, uint8_t *data, uint8_t count, uint8_t *written)
{
    FILE_CALL(mad_type, mad_key, type, key, maid, move_blocks(1, file_block, maid, start, count, data, written));
}

EXPORT int RDINTv2_NS_ReadCard(uint8_t port, int type, const uint8_t *key, uint8_t start, uint8_t count, uint8_t *read, uint8_t *data)
{
    int r = keys_for_blocks(type, key, start, count);
    return r == LRSUCCESS ? move_blocks(0, card_block, NULL, start, count, data, read) : r;
}

EXPORT int RDINTv2_NS_WriteCard(uint8_t port, int type, const uint8_t *key, uint8_t start, uint8_t *data, uint8_t count, uint8_t *written)
{
    int r = keys_for_blocks(type, key, start, count);
    return r == LRSUCCESS ? move_blocks(1, card_block, NULL, start, count, data, written) : r;
}

EXPORT int RDINTv2_ReadCard(uint8_t port, uint8_t start, uint8_t count, uint8_t *read, uint8_t *data)
{
    return RDINTv2_NS_ReadCard(port, 0, loaded_key(), start, count, read, data);
}

EXPORT int RDINTv2_WriteCard(uint8_t port, uint8_t start, uint8_t *data, uint8_t count, uint8_t *written)
{
    return RDINTv2_NS_WriteCard(port, 0, loaded_key(), start, data, count, written);
}

EXPORT int RDINTv2_IncrementPurse(uint8_t port, const maid_t *maid, uint8_t n, const uint32_t *value)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, purse_by(file_block, maid, n, *value, NULL));
}

EXPORT int RDINTv2_DecrementPurse(uint8_t port, const maid_t *maid, uint8_t n, const uint32_t *value)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, purse_by(file_block, maid, n, -(int64_t)*value, NULL));
}

EXPORT int RDINTv2_ReadPurse(uint8_t port, const maid_t *maid, uint8_t n, uint32_t *value)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, purse_by(file_block, maid, n, 0, value));
}

EXPORT int RDINTv2_BackupPurse(uint8_t port, const maid_t *maid, uint8_t src, uint8_t dest)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, backup_by(file_block, maid, src, dest));
}

EXPORT int RDINTv2_IncrementPurseByMAID(uint8_t port, const maid_t *maid, uint8_t block, const uint32_t *value)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, purse_by(maid_block, maid, block, *value, NULL));
}

EXPORT int RDINTv2_DecrementPurseByMAID(uint8_t port, const maid_t *maid, uint8_t block, const uint32_t *value)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, purse_by(maid_block, maid, block, -(int64_t)*value, NULL));
}

EXPORT int RDINTv2_ReadPurseByMAID(uint8_t port, const maid_t *maid, uint8_t block, uint32_t *value)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, purse_by(maid_block, maid, block, 0, value));
}

EXPORT int RDINTv2_BackupPurseByMAID(uint8_t port, const maid_t *maid, uint8_t src, uint8_t dest)
{
    FILE_CALL(0, loaded_key(), 0, loaded_key(), maid, backup_by(maid_block, maid, src, dest));
}

EXPORT int RDINTv2_NS_IncrementPurse(uint8_t port, int mad_type, const uint8_t *mad_key, int type, const uint8_t *key,
                                     const maid_t *maid, uint8_t n, const uint32_t *value)
{
    FILE_CALL(mad_type, mad_key, type, key, maid, purse_by(file_block, maid, n, *value, NULL));
}

EXPORT int RDINTv2_NS_DecrementPurse(uint8_t port, int mad_type, const uint8_t *mad_key, int type, const uint8_t *key,
                                     const maid_t *maid, uint8_t n, const uint32_t *value)
{
    FILE_CALL(mad_type, mad_key, type, key, maid, purse_by(file_block, maid, n, -(int64_t)*value, NULL));
}

EXPORT int RDINTv2_NS_ReadPurse(uint8_t port, int mad_type, const uint8_t *mad_key, int type, const uint8_t *key,
                                const maid_t *maid, uint8_t n, uint32_t *value)
{
    FILE_CALL(mad_type, mad_key, type, key, maid, purse_by(file_block, maid, n, 0, value));
}

EXPORT int RDINTv2_NS_BackupPurse(uint8_t port, int mad_type, const uint8_t *mad_key, int type, const uint8_t *key,
                                  const maid_t *maid, uint8_t src, uint8_t dest)
{
    FILE_CALL(mad_type, mad_key, type, key, maid, backup_by(file_block, maid, src, dest));
}

/* u8BlkNo: the file's size in blocks (AddCardFile) or the purse's block in its file (AddCardPurse). */
EXPORT int RDINTv2_AddCardFile(uint8_t port, int common, const maid_t *maid, uint8_t blocks, const uint8_t *content)
{
    return add_file(common, maid, 0, blocks, content, NULL);
}

EXPORT int RDINTv2_AddCardFileByMAID(uint8_t port, int common, const maid_t *maid, uint8_t sector, uint8_t blocks, const uint8_t *content)
{
    return blocks > 3 || !dir_entry(sector) ? LRPARAM : add_file(common, maid, sector, blocks, content, NULL);
}

EXPORT int RDINTv2_AddCardPurse(uint8_t port, int common, const maid_t *maid, uint8_t n, const uint32_t *value)
{
    return n > 2 ? LRPARAM : add_file(common, maid, 0, n + 1, NULL, value);
}

EXPORT int RDINTv2_AddCardPurseByMAID(uint8_t port, int common, const maid_t *maid, uint8_t sector, uint8_t n, const uint32_t *value)
{
    return n > 2 || !dir_entry(sector) ? LRPARAM : add_file(common, maid, sector, n + 1, NULL, value);
}

EXPORT int RDINTv2_DeleteCardFile(uint8_t port, int common, const maid_t *maid) { return delete_file(common, maid, 0); }

EXPORT int RDINTv2_DeleteCardFileByMAID(uint8_t port, int common, const maid_t *maid, uint8_t sector)
{
    return dir_entry(sector) ? delete_file(common, maid, sector) : LRPARAM;
}

EXPORT int RDINTv2_DeleteAllFile(uint8_t port, int common) { return delete_file(common, NULL, 0); }
