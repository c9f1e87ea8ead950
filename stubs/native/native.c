/* Stand-in for "Native" (Native.dll), the program's own native library, which is not in the
 * sources. Built as libNative.so for Mono; App.config maps the DllImport names to it.
 * Holds only the functions that built code calls, each doing the computation that its name and
 * its callers give: crc32c, SHA-256, xxh64 and MD5 follow their published definitions. */
#include <stdint.h>
#include <string.h>
#include <math.h>

/* ---- CRC-32C (Castagnoli, reflected polynomial 0x82F63B78) ---- */

/* Continues a CRC-32C over buffer[start, start + length); a seed of 0 starts a new one. */
uint32_t crc32c_append(uint32_t seed, const uint8_t *buffer, int start, int length)
{
    uint32_t crc = ~seed;
    for (int i = 0; i < length; i++) {
        crc ^= buffer[start + i];
        for (int bit = 0; bit < 8; bit++)
            crc = (crc >> 1) ^ (0x82F63B78u & (0u - (crc & 1u)));
    }
    return ~crc;
}

/* ---- SHA-256 (FIPS 180-4) ---- */

typedef struct {
    uint32_t h[8];
    uint64_t length;
    uint8_t block[64];
    uint32_t used;
} sha256_context;

static const uint32_t sha256_k[64] = {
    0x428a2f98, 0x71374491, 0xb5c0fbcf, 0xe9b5dba5, 0x3956c25b, 0x59f111f1, 0x923f82a4, 0xab1c5ed5,
    0xd807aa98, 0x12835b01, 0x243185be, 0x550c7dc3, 0x72be5d74, 0x80deb1fe, 0x9bdc06a7, 0xc19bf174,
    0xe49b69c1, 0xefbe4786, 0x0fc19dc6, 0x240ca1cc, 0x2de92c6f, 0x4a7484aa, 0x5cb0a9dc, 0x76f988da,
    0x983e5152, 0xa831c66d, 0xb00327c8, 0xbf597fc7, 0xc6e00bf3, 0xd5a79147, 0x06ca6351, 0x14292967,
    0x27b70a85, 0x2e1b2138, 0x4d2c6dfc, 0x53380d13, 0x650a7354, 0x766a0abb, 0x81c2c92e, 0x92722c85,
    0xa2bfe8a1, 0xa81a664b, 0xc24b8b70, 0xc76c51a3, 0xd192e819, 0xd6990624, 0xf40e3585, 0x106aa070,
    0x19a4c116, 0x1e376c08, 0x2748774c, 0x34b0bcb5, 0x391c0cb3, 0x4ed8aa4a, 0x5b9cca4f, 0x682e6ff3,
    0x748f82ee, 0x78a5636f, 0x84c87814, 0x8cc70208, 0x90befffa, 0xa4506ceb, 0xbef9a3f7, 0xc67178f2};

#define ROR32(x, n) (((x) >> (n)) | ((x) << (32 - (n))))

static void sha256_block(sha256_context *c, const uint8_t *p)
{
    uint32_t w[64], s[8];
    for (int i = 0; i < 16; i++)
        w[i] = (uint32_t)p[4 * i] << 24 | (uint32_t)p[4 * i + 1] << 16 | (uint32_t)p[4 * i + 2] << 8 | p[4 * i + 3];
    for (int i = 16; i < 64; i++)
        w[i] = w[i - 16] + (ROR32(w[i - 15], 7) ^ ROR32(w[i - 15], 18) ^ (w[i - 15] >> 3)) + w[i - 7] +
               (ROR32(w[i - 2], 17) ^ ROR32(w[i - 2], 19) ^ (w[i - 2] >> 10));
    memcpy(s, c->h, sizeof s);
    for (int i = 0; i < 64; i++) {
        uint32_t t1 = s[7] + (ROR32(s[4], 6) ^ ROR32(s[4], 11) ^ ROR32(s[4], 25)) + ((s[4] & s[5]) ^ (~s[4] & s[6])) + sha256_k[i] + w[i];
        uint32_t t2 = (ROR32(s[0], 2) ^ ROR32(s[0], 13) ^ ROR32(s[0], 22)) + ((s[0] & s[1]) ^ (s[0] & s[2]) ^ (s[1] & s[2]));
        memmove(s + 1, s, 7 * sizeof(uint32_t));
        s[4] += t1;
        s[0] = t1 + t2;
    }
    for (int i = 0; i < 8; i++)
        c->h[i] += s[i];
}

void SHA256Init(sha256_context *c)
{
    static const uint32_t initial[8] = {0x6a09e667, 0xbb67ae85, 0x3c6ef372, 0xa54ff53a,
                                        0x510e527f, 0x9b05688c, 0x1f83d9ab, 0x5be0cd19};
    memcpy(c->h, initial, sizeof initial);
    c->length = 0;
    c->used = 0;
}

void SHA256Update(sha256_context *c, const uint8_t *data, uint32_t offset, uint32_t length)
{
    const uint8_t *p = data + offset;
    c->length += length;
    while (length > 0) {
        uint32_t n = 64 - c->used < length ? 64 - c->used : length;
        memcpy(c->block + c->used, p, n);
        c->used += n;
        p += n;
        length -= n;
        if (c->used == 64) {
            sha256_block(c, c->block);
            c->used = 0;
        }
    }
}

/* Writes the 32-byte digest. */
void SHA256Final(sha256_context *c, uint8_t *hash)
{
    uint64_t bits = c->length * 8;
    uint8_t pad[72] = {0x80};
    uint32_t padLength = (c->used < 56 ? 56 : 120) - c->used;
    for (int i = 0; i < 8; i++)
        pad[padLength + i] = (uint8_t)(bits >> (56 - 8 * i));
    SHA256Update(c, pad, 0, padLength + 8);
    for (int i = 0; i < 32; i++)
        hash[i] = (uint8_t)(c->h[i / 4] >> (24 - 8 * (i % 4)));
}

static void sha256_digest(const uint8_t *data, uint32_t offset, uint32_t length, uint8_t *hash)
{
    sha256_context c;
    SHA256Init(&c);
    SHA256Update(&c, data, offset, length);
    SHA256Final(&c, hash);
}

/* Digest bytes 8..15 read big-endian. */
uint64_t SHA256HiBe(const uint8_t *data, uint32_t offset, uint32_t length)
{
    uint8_t hash[32];
    uint64_t value = 0;
    sha256_digest(data, offset, length, hash);
    for (int i = 8; i < 16; i++)
        value = value << 8 | hash[i];
    return value;
}

/* Digest bytes 0..7 read little-endian (the start of a Btrfs SHA-256 checksum field). */
uint64_t SHA256LoLe(const uint8_t *data, uint32_t offset, uint32_t length)
{
    uint8_t hash[32];
    uint64_t value = 0;
    sha256_digest(data, offset, length, hash);
    for (int i = 7; i >= 0; i--)
        value = value << 8 | hash[i];
    return value;
}

/* The first four digest words as two 64-bit halves, each word in its low or high 32 bits. */
void SHA256s(const uint8_t *data, uint32_t offset, uint32_t length, uint64_t *hash0, uint64_t *hash1)
{
    sha256_context c;
    uint8_t hash[32];
    SHA256Init(&c);
    SHA256Update(&c, data, offset, length);
    SHA256Final(&c, hash);
    *hash0 = (uint64_t)c.h[1] << 32 | c.h[0];
    *hash1 = (uint64_t)c.h[3] << 32 | c.h[2];
}

/* SHA256s over count consecutive parts of length bytes, into pairs of 64-bit results. */
void SHA256m(const uint8_t *data, uint32_t offset, uint32_t length, uint32_t count, uint64_t *results)
{
    for (uint32_t i = 0; i < count; i++)
        SHA256s(data, offset + i * length, length, &results[2 * i], &results[2 * i + 1]);
}

/* Eight SHA256LoLe values over 4096-byte windows that start 512 bytes apart. */
void sha256_8x_btrfs(const uint8_t *data, int offset, uint64_t *results)
{
    for (int i = 0; i < 8; i++)
        results[i] = SHA256LoLe(data, (uint32_t)(offset + i * 512), 4096);
}

/* ---- xxHash64 ---- */

static const uint64_t XXP1 = 11400714785074694791ULL, XXP2 = 14029467366897019727ULL,
                      XXP3 = 1609587929392839161ULL, XXP4 = 9650029242287828579ULL,
                      XXP5 = 2870177450012600261ULL;

#define ROL64(x, n) (((x) << (n)) | ((x) >> (64 - (n))))

static uint64_t read64(const uint8_t *p)
{
    uint64_t v;
    memcpy(&v, p, 8);
    return v;
}

static uint32_t read32(const uint8_t *p)
{
    uint32_t v;
    memcpy(&v, p, 4);
    return v;
}

static uint64_t xxh64_round(uint64_t acc, uint64_t input)
{
    acc += input * XXP2;
    acc = ROL64(acc, 31);
    return acc * XXP1;
}

static uint64_t xxh64_merge(uint64_t acc, uint64_t value)
{
    acc ^= xxh64_round(0, value);
    return acc * XXP1 + XXP4;
}

uint64_t xxh64(const uint8_t *data, int offset, int length, uint64_t seed)
{
    const uint8_t *p = data + offset, *end = p + length;
    uint64_t h;
    if (length >= 32) {
        uint64_t v1 = seed + XXP1 + XXP2, v2 = seed + XXP2, v3 = seed, v4 = seed - XXP1;
        for (; p + 32 <= end; p += 32) {
            v1 = xxh64_round(v1, read64(p));
            v2 = xxh64_round(v2, read64(p + 8));
            v3 = xxh64_round(v3, read64(p + 16));
            v4 = xxh64_round(v4, read64(p + 24));
        }
        h = ROL64(v1, 1) + ROL64(v2, 7) + ROL64(v3, 12) + ROL64(v4, 18);
        h = xxh64_merge(xxh64_merge(xxh64_merge(xxh64_merge(h, v1), v2), v3), v4);
    } else {
        h = seed + XXP5;
    }
    h += (uint64_t)length;
    for (; p + 8 <= end; p += 8)
        h = ROL64(h ^ xxh64_round(0, read64(p)), 27) * XXP1 + XXP4;
    if (p + 4 <= end) {
        h = ROL64(h ^ (uint64_t)read32(p) * XXP1, 23) * XXP2 + XXP3;
        p += 4;
    }
    for (; p < end; p++)
        h = ROL64(h ^ *p * XXP5, 11) * XXP1;
    h ^= h >> 33;
    h *= XXP2;
    h ^= h >> 29;
    h *= XXP3;
    return h ^ (h >> 32);
}

/* ---- MD5 (RFC 1321) ---- */

typedef struct {
    uint32_t h[4];
    uint64_t length;
    uint8_t block[64];
    uint32_t used;
} md5_context;

static const uint32_t md5_k[64] = {
    0xd76aa478, 0xe8c7b756, 0x242070db, 0xc1bdceee, 0xf57c0faf, 0x4787c62a, 0xa8304613, 0xfd469501,
    0x698098d8, 0x8b44f7af, 0xffff5bb1, 0x895cd7be, 0x6b901122, 0xfd987193, 0xa679438e, 0x49b40821,
    0xf61e2562, 0xc040b340, 0x265e5a51, 0xe9b6c7aa, 0xd62f105d, 0x02441453, 0xd8a1e681, 0xe7d3fbc8,
    0x21e1cde6, 0xc33707d6, 0xf4d50d87, 0x455a14ed, 0xa9e3e905, 0xfcefa3f8, 0x676f02d9, 0x8d2a4c8a,
    0xfffa3942, 0x8771f681, 0x6d9d6122, 0xfde5380c, 0xa4beea44, 0x4bdecfa9, 0xf6bb4b60, 0xbebfbc70,
    0x289b7ec6, 0xeaa127fa, 0xd4ef3085, 0x04881d05, 0xd9d4d039, 0xe6db99e5, 0x1fa27cf8, 0xc4ac5665,
    0xf4292244, 0x432aff97, 0xab9423a7, 0xfc93a039, 0x655b59c3, 0x8f0ccc92, 0xffeff47d, 0x85845dd1,
    0x6fa87e4f, 0xfe2ce6e0, 0xa3014314, 0x4e0811a1, 0xf7537e82, 0xbd3af235, 0x2ad7d2bb, 0xeb86d391};

static const uint8_t md5_r[16] = {7, 12, 17, 22, 5, 9, 14, 20, 4, 11, 16, 23, 6, 10, 15, 21};

static void md5_block(md5_context *c, const uint8_t *p)
{
    uint32_t a = c->h[0], b = c->h[1], cc = c->h[2], d = c->h[3];
    for (int i = 0; i < 64; i++) {
        uint32_t f;
        int g;
        if (i < 16) {
            f = (b & cc) | (~b & d);
            g = i;
        } else if (i < 32) {
            f = (d & b) | (~d & cc);
            g = (5 * i + 1) % 16;
        } else if (i < 48) {
            f = b ^ cc ^ d;
            g = (3 * i + 5) % 16;
        } else {
            f = cc ^ (b | ~d);
            g = (7 * i) % 16;
        }
        f += a + md5_k[i] + read32(p + 4 * g);
        a = d;
        d = cc;
        cc = b;
        int r = md5_r[(i / 16) * 4 + i % 4];
        b += (f << r) | (f >> (32 - r));
    }
    c->h[0] += a;
    c->h[1] += b;
    c->h[2] += cc;
    c->h[3] += d;
}

void MD5Init(md5_context *c)
{
    c->h[0] = 0x67452301;
    c->h[1] = 0xefcdab89;
    c->h[2] = 0x98badcfe;
    c->h[3] = 0x10325476;
    c->length = 0;
    c->used = 0;
}

void MD5Update(md5_context *c, const uint8_t *data, int64_t offset, int64_t size)
{
    const uint8_t *p = data + offset;
    c->length += (uint64_t)size;
    while (size > 0) {
        uint32_t n = (int64_t)(64 - c->used) < size ? 64 - c->used : (uint32_t)size;
        memcpy(c->block + c->used, p, n);
        c->used += n;
        p += n;
        size -= n;
        if (c->used == 64) {
            md5_block(c, c->block);
            c->used = 0;
        }
    }
}

/* The 16-byte digest as two 64-bit halves read little-endian. */
void MD5Final(md5_context *c, uint64_t *result1, uint64_t *result2)
{
    uint64_t bits = c->length * 8;
    uint8_t pad[72] = {0x80};
    uint32_t padLength = (c->used < 56 ? 56 : 120) - c->used;
    memcpy(pad + padLength, &bits, 8);
    MD5Update(c, pad, 0, padLength + 8);
    *result1 = (uint64_t)c->h[1] << 32 | c->h[0];
    *result2 = (uint64_t)c->h[3] << 32 | c->h[2];
}

void MD5Calc(const uint8_t *data, int64_t offset, int64_t size, uint64_t *result1, uint64_t *result2)
{
    md5_context c;
    MD5Init(&c);
    MD5Update(&c, data, offset, size);
    MD5Final(&c, result1, result2);
}

/* ---- Buffers ---- */

void zerofill(uint8_t *buffer, int offset, int length)
{
    memset(buffer + offset, 0, (size_t)length);
}

/* XORs other[otherOffset, + length) into target[targetOffset, + length), as a RAID parity rebuild. */
void r_x(uint8_t *target, const uint8_t *other, int targetOffset, int otherOffset, int length)
{
    for (int i = 0; i < length; i++)
        target[targetOffset + i] ^= other[otherOffset + i];
}

/* For count 512-byte sectors from offset: the number of nonzero bytes (0 for a zero sector) and
 * the Shannon entropy of the byte values in bits per byte. */
void r_e(const uint8_t *data, int offset, int count, int32_t *counts, double *results)
{
    for (int sector = 0; sector < count; sector++) {
        const uint8_t *p = data + offset + sector * 512;
        int histogram[256] = {0};
        double entropy = 0;
        for (int i = 0; i < 512; i++)
            histogram[p[i]]++;
        for (int value = 0; value < 256; value++)
            if (histogram[value] > 0) {
                double share = histogram[value] / 512.0;
                entropy -= share * log2(share);
            }
        counts[sector] = 512 - histogram[0];
        results[sector] = entropy;
    }
}

/* ---- JPEG ---- */

/* One 8x8 block: dequantizes the 64 coefficients (both arrays in zigzag order), runs the inverse
 * DCT, shifts the level by 128 and writes samples clamped to 0..255 at output[offset + row *
 * stride + column]. Every row is computed, which serves each decode mode. */
void DSB(const int16_t *coefficients, const double *quantTable, int32_t *output, int offset, int stride, int mode)
{
    static const uint8_t zigzag[64] = {
        0, 1, 8, 16, 9, 2, 3, 10, 17, 24, 32, 25, 18, 11, 4, 5, 12, 19, 26, 33, 40, 48,
        41, 34, 27, 20, 13, 6, 7, 14, 21, 28, 35, 42, 49, 56, 57, 50, 43, 36, 29, 22, 15, 23,
        30, 37, 44, 51, 58, 59, 52, 45, 38, 31, 39, 46, 53, 60, 61, 54, 47, 55, 62, 63};
    double block[64] = {0}, rows[64], cosines[8][8];
    (void)mode;
    for (int k = 0; k < 64; k++)
        block[zigzag[k]] = coefficients[k] * quantTable[k];
    for (int x = 0; x < 8; x++)
        for (int u = 0; u < 8; u++)
            cosines[x][u] = (u == 0 ? sqrt(0.5) : 1.0) * cos((2 * x + 1) * u * M_PI / 16) / 2;
    for (int y = 0; y < 8; y++)
        for (int x = 0; x < 8; x++) {
            double sum = 0;
            for (int u = 0; u < 8; u++)
                sum += cosines[x][u] * block[y * 8 + u];
            rows[y * 8 + x] = sum;
        }
    for (int x = 0; x < 8; x++)
        for (int y = 0; y < 8; y++) {
            double sum = 0;
            for (int v = 0; v < 8; v++)
                sum += cosines[y][v] * rows[v * 8 + x];
            int sample = (int)lround(sum + 128);
            output[offset + y * stride + x] = sample < 0 ? 0 : sample > 255 ? 255 : sample;
        }
}

/* ---- AES ---- */

/* Size of an AES context: encryption and decryption round keys for up to 256-bit keys. */
int AesContextSize(void)
{
    return (int)(2 * 60 * sizeof(uint32_t) + sizeof(int));
}

/* AES (FIPS-197) with tables computed at first use, and XTS (IEEE 1619) decryption of 512-byte
 * units. A context holds the expanded encryption key (up to 60 words) and the round count. */
static uint8_t sbox[256], inv_sbox[256];

static uint8_t xtime(uint8_t value)
{
    return (uint8_t)((value << 1) ^ ((value & 0x80) ? 0x1b : 0));
}

static uint8_t gmul(uint8_t a, uint8_t b)
{
    uint8_t product = 0;
    while (b) {
        if (b & 1) product ^= a;
        a = xtime(a);
        b >>= 1;
    }
    return product;
}

static void aes_tables(void)
{
    if (sbox[0] == 0x63) return;
    /* sbox[0] is set last, so a finished table is what the test above sees. */
    for (int i = 255; i >= 0; i--) {
        uint8_t inverse = 0;
        for (int j = 1; j < 256 && i; j++)
            if (gmul((uint8_t)i, (uint8_t)j) == 1) { inverse = (uint8_t)j; break; }
        uint8_t s = inverse, x = inverse;
        for (int k = 0; k < 4; k++) {
            x = (uint8_t)((x << 1) | (x >> 7));
            s ^= x;
        }
        s ^= 0x63;
        sbox[i] = s;
        inv_sbox[s] = (uint8_t)i;
    }
}

typedef struct { uint32_t words[60]; uint32_t unused[60]; int rounds; } aes_context;

void AesInit(uint8_t *context, int decrypt, const uint8_t *key, int keyLength)
{
    aes_context *ctx = (aes_context *)context;
    int nk = keyLength / 4, total;
    uint8_t rcon = 1;
    (void)decrypt;
    aes_tables();
    ctx->rounds = nk + 6;
    total = 4 * (ctx->rounds + 1);
    for (int i = 0; i < nk; i++)
        ctx->words[i] = (uint32_t)key[4 * i] << 24 | (uint32_t)key[4 * i + 1] << 16 | (uint32_t)key[4 * i + 2] << 8 | key[4 * i + 3];
    for (int i = nk; i < total; i++) {
        uint32_t t = ctx->words[i - 1];
        if (i % nk == 0) {
            t = (t << 8) | (t >> 24);
            t = (uint32_t)sbox[t >> 24] << 24 | (uint32_t)sbox[(t >> 16) & 255] << 16 | (uint32_t)sbox[(t >> 8) & 255] << 8 | sbox[t & 255];
            t ^= (uint32_t)rcon << 24;
            rcon = xtime(rcon);
        } else if (nk > 6 && i % nk == 4) {
            t = (uint32_t)sbox[t >> 24] << 24 | (uint32_t)sbox[(t >> 16) & 255] << 16 | (uint32_t)sbox[(t >> 8) & 255] << 8 | sbox[t & 255];
        }
        ctx->words[i] = ctx->words[i - nk] ^ t;
    }
}

static void add_round_key(uint8_t *state, const aes_context *ctx, int round)
{
    for (int c = 0; c < 4; c++)
        for (int r = 0; r < 4; r++)
            state[4 * c + r] ^= (uint8_t)(ctx->words[4 * round + c] >> (24 - 8 * r));
}

static void aes_encrypt_block(const aes_context *ctx, uint8_t *state)
{
    uint8_t t[16];
    add_round_key(state, ctx, 0);
    for (int round = 1; round <= ctx->rounds; round++) {
        for (int i = 0; i < 16; i++) t[i] = sbox[state[(i + 4 * (i % 4)) % 16]];
        if (round < ctx->rounds)
            for (int c = 0; c < 4; c++) {
                uint8_t *col = t + 4 * c, a0 = col[0], a1 = col[1], a2 = col[2], a3 = col[3];
                col[0] = (uint8_t)(xtime(a0) ^ xtime(a1) ^ a1 ^ a2 ^ a3);
                col[1] = (uint8_t)(a0 ^ xtime(a1) ^ xtime(a2) ^ a2 ^ a3);
                col[2] = (uint8_t)(a0 ^ a1 ^ xtime(a2) ^ xtime(a3) ^ a3);
                col[3] = (uint8_t)(xtime(a0) ^ a0 ^ a1 ^ a2 ^ xtime(a3));
            }
        memcpy(state, t, 16);
        add_round_key(state, ctx, round);
    }
}

static void aes_decrypt_block(const aes_context *ctx, uint8_t *state)
{
    uint8_t t[16];
    add_round_key(state, ctx, ctx->rounds);
    for (int round = ctx->rounds - 1; round >= 0; round--) {
        for (int i = 0; i < 16; i++) t[(i + 4 * (i % 4)) % 16] = inv_sbox[state[i]];
        memcpy(state, t, 16);
        add_round_key(state, ctx, round);
        if (round > 0)
            for (int c = 0; c < 4; c++) {
                uint8_t *col = state + 4 * c, a0 = col[0], a1 = col[1], a2 = col[2], a3 = col[3];
                col[0] = (uint8_t)(gmul(a0, 14) ^ gmul(a1, 11) ^ gmul(a2, 13) ^ gmul(a3, 9));
                col[1] = (uint8_t)(gmul(a0, 9) ^ gmul(a1, 14) ^ gmul(a2, 11) ^ gmul(a3, 13));
                col[2] = (uint8_t)(gmul(a0, 13) ^ gmul(a1, 9) ^ gmul(a2, 14) ^ gmul(a3, 11));
                col[3] = (uint8_t)(gmul(a0, 11) ^ gmul(a1, 13) ^ gmul(a2, 9) ^ gmul(a3, 14));
            }
    }
}

/* Decrypts one 512-byte XTS unit: key1 decrypts the data, key2 (both AesInit contexts)
 * encrypts the little-endian unit number into the first tweak. */
void AesXtsDecryptSector(int keyBits, const uint8_t *data, int offset, uint8_t *output, int outputOffset, const uint8_t *key1, const uint8_t *key2, uint64_t sector)
{
    uint8_t tweak[16] = {0}, block[16];
    (void)keyBits;
    for (int i = 0; i < 8; i++) tweak[i] = (uint8_t)(sector >> (8 * i));
    aes_encrypt_block((const aes_context *)key2, tweak);
    for (int b = 0; b < 32; b++) {
        for (int i = 0; i < 16; i++) block[i] = data[offset + 16 * b + i] ^ tweak[i];
        aes_decrypt_block((const aes_context *)key1, block);
        for (int i = 0; i < 16; i++) output[outputOffset + 16 * b + i] = block[i] ^ tweak[i];
        uint8_t carry = tweak[15] >> 7;
        for (int i = 15; i > 0; i--) tweak[i] = (uint8_t)((tweak[i] << 1) | (tweak[i - 1] >> 7));
        tweak[0] = (uint8_t)((tweak[0] << 1) ^ (carry ? 0x87 : 0));
    }
}
