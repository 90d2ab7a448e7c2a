#!/usr/bin/env bash
# Makes the sample disk images that the tests and the start command use, in the folder given
# (default: tests/images). The files copied into them are kept under <folder>/files, so a test can
# compare what the program recovers with the originals.
#   disk0.img  an MBR disk: partition 1 FAT32 (label FATDISK), partition 2 NTFS (label NTFSDISK)
#   disk1.img  the same disk with its partition table zeroed (a disk whose partitions are lost)
#   small-clusters.img  an MBR disk whose one NTFS partition has 512-byte clusters, smaller than its
#              1 KiB file records (given only to the tests that scan it)
#   fat-ends.img, label-and-bin.img, records.img, gaps.img, lost-boot.img, same-names.img: disks
#              that only the tests that scan them name, each described where it is made below
# Needs: dosfstools, mtools, ntfs-3g (mount as root), fdisk, python3.
set -euo pipefail
out=$(realpath -m "${1:-$(dirname "$0")/images}")
rm -rf "$out"; mkdir -p "$out/files"; cd "$out"
export MTOOLS_SKIP_CHECK=1 TZ=UTC
stamp='2024-05-06 07:08:10'

# The contents: text whose bytes a test can check, and small pictures, a page and an archive.
python3 - files <<'PY'
import os, sys, struct, zlib, zipfile
d = sys.argv[1]
def put(name, data):
    p = os.path.join(d, name); os.makedirs(os.path.dirname(p), exist_ok=True)
    open(p, 'wb').write(data if isinstance(data, bytes) else data.encode())
def text(tag, size):
    line = ('%s line ' % tag)
    return ''.join('%s%06d\n' % (line, i) for i in range(size // (len(line) + 7) + 1))[:size]
def png(w, h, rgb):
    raw = b''.join(b'\0' + bytes(rgb) * w for _ in range(h))
    chunk = lambda t, b: struct.pack('>I', len(b)) + t + b + struct.pack('>I', zlib.crc32(t + b))
    return b'\x89PNG\r\n\x1a\n' + chunk(b'IHDR', struct.pack('>IIBBBBB', w, h, 8, 2, 0, 0, 0)) + chunk(b'IDAT', zlib.compress(raw)) + chunk(b'IEND', b'')
def bmp(w, h, bgr):
    row = (bytes(bgr) * w).ljust((w * 3 + 3) // 4 * 4, b'\0')
    pix = row * h
    return b'BM' + struct.pack('<IHHI', 54 + len(pix), 0, 0, 54) + struct.pack('<IiiHHIIiiII', 40, w, h, 1, 24, 0, len(pix), 2835, 2835, 0, 0) + pix
def gif(w, h):
    return (b'GIF89a' + struct.pack('<HH', w, h) + b'\x80\x00\x00' + b'\x00\x80\x00' + b'\xff\xff\xff'
            + b',' + struct.pack('<HHHH', 0, 0, w, h) + b'\x00' + b'\x02\x02\x44\x01\x00;')
def zipped(entries):
    import io
    b = io.BytesIO()
    with zipfile.ZipFile(b, 'w') as z:
        z.writestr('docs/', '')
        for n, c in entries: z.writestr(zipfile.ZipInfo(n, (2024, 5, 6, 7, 8, 10)), c)
    return b.getvalue()
for fs in ('fat', 'ntfs'):
    put(fs + '/Docs/Reports/Annual report for the year 2024.txt', text(fs + ' annual', 1500))
    put(fs + '/Docs/notes.txt', text(fs + ' notes', 300))
    put(fs + '/Docs/deleted long named document.txt', text(fs + ' deleted small', 400))
    put(fs + '/Docs/big deleted file.txt', text(fs + ' deleted big', 9000))
    put(fs + '/Pictures/green.png', png(40, 30, (0, 160, 0)))
    put(fs + '/Pictures/deleted blue.png', png(64, 48, (0, 0, 200)))
    put(fs + '/Pictures/red.bmp', bmp(20, 10, (0, 0, 220)))
    put(fs + '/Pictures/dot.gif', gif(2, 2))
    put(fs + '/Web/deleted page.html', '<html><body><h1>%s page</h1><p>Recovered text.</p></body></html>\n' % fs)
    put(fs + '/Archive/deleted bundle.zip', zipped([('docs/readme.txt', text('zip readme', 2000)), ('data.bin', bytes(range(256)) * 20)]))
    put(fs + '/Old Folder/first old file.txt', text(fs + ' old first', 700))
    put(fs + '/Old Folder/second old file.txt', text(fs + ' old second', 2600))
    if fs == 'fat':
        put(fs + '/Docs/fragmented report.txt', text(fs + ' fragmented', 3000))
    for i in range(40):
        put(fs + '/Many/entry number %02d in a long list.txt' % i, text('%s many %02d' % (fs, i), 100 + i))
put('small/Letters/live letter.txt', text('small live', 700))
put('small/big live file.bin', text('small big', 250000))
put('small/Letters/deleted letter.txt', text('small deleted', 900))
PY
find files -exec touch -d "$stamp" {} +

# FAT32, 1 sector a cluster, so that files span clusters and /Many spans several directory clusters.
fatstart=2048; fatsize=$((40 * 2048)); ntfsstart=$((fatstart + fatsize)); ntfssize=$((24 * 2048))
truncate -s $((fatsize * 512)) fat.img
mkfs.vfat -F 32 -s 1 -h $fatstart -n FATDISK -i 1234ABCD fat.img >/dev/null
f="-i fat.img"
# SPARE (cluster 3) holds GAP.TMP (cluster 4), freed at the end to split a file in two.
mmd $f ::/SPARE; head -c 512 /dev/zero > GAP.TMP; mcopy $f GAP.TMP ::/SPARE/GAP.TMP; rm GAP.TMP
mmd $f ::/Docs ::/Docs/Reports ::/Pictures ::/Web ::/Archive "::/Old Folder" ::/Many
for p in "Docs/Reports/Annual report for the year 2024.txt" "Docs/notes.txt" "Docs/deleted long named document.txt" \
         "Docs/big deleted file.txt" "Pictures/green.png" "Pictures/deleted blue.png" "Pictures/red.bmp" \
         "Pictures/dot.gif" "Web/deleted page.html" "Archive/deleted bundle.zip" \
         "Old Folder/first old file.txt" "Old Folder/second old file.txt"; do
  mcopy -m $f "files/fat/$p" "::/$p"
done
for p in files/fat/Many/*; do mcopy -m $f "$p" "::/Many/$(basename "$p")"; done
# A live file in two pieces: GAP.TMP's cluster goes, its entry is blanked, and the next-free hint
# of FSInfo points before it, so the file takes cluster 4 and then clusters after the last used.
mdel $f ::/SPARE/GAP.TMP
python3 - <<'PY'
import struct
with open('fat.img', 'r+b') as img:
    boot = img.read(512)
    reserved, fats, fatsize, fsinfo = struct.unpack_from('<H', boot, 14)[0], boot[16], struct.unpack_from('<I', boot, 36)[0], struct.unpack_from('<H', boot, 48)[0]
    img.seek((reserved + fats * fatsize + 1) * 512 + 64); img.write(bytes(32))
    img.seek(fsinfo * 512 + 492); img.write(struct.pack('<I', 3))
PY
mcopy -m $f "files/fat/Docs/fragmented report.txt" "::/Docs/fragmented report.txt"
mdel $f "::/Docs/deleted long named document.txt" "::/Docs/big deleted file.txt" "::/Pictures/deleted blue.png" \
        "::/Web/deleted page.html" "::/Archive/deleted bundle.zip" "::/Many/entry number 07 in a long list.txt"
mdeltree $f "::/Old Folder"

# NTFS, written through ntfs-3g; a recycled file is a $I/$R pair in $RECYCLE.BIN\<SID>.
truncate -s $((ntfssize * 512)) ntfs.img
mkntfs -F -Q -q -H 255 -S 63 -L NTFSDISK --partition-start $ntfsstart ntfs.img 2>/dev/null
mkdir -p mnt; ntfs-3g ntfs.img mnt
( cd files/ntfs && find . -type d -exec mkdir -p "../../mnt/{}" \; && find . -type f -exec cp -p "{}" "../../mnt/{}" \; )
sid='S-1-5-21-1004336348-1177238915-682003330-1000'
mkdir -p "mnt/\$RECYCLE.BIN/$sid"
python3 - "files/ntfs/Docs/notes.txt" "mnt/\$RECYCLE.BIN/$sid" <<'PY'
import sys, os, shutil
src, bin_ = sys.argv[1], sys.argv[2]
data = open(src, 'rb').read()
name = 'C:\\Docs\\recycled notes.txt'
info = (1).to_bytes(8, 'little') + len(data).to_bytes(8, 'little') + (133597000000000000).to_bytes(8, 'little')
info += name.encode('utf-16-le').ljust(520, b'\0')
open(os.path.join(bin_, '$IABC123.txt'), 'wb').write(info)
shutil.copyfile(src, os.path.join(bin_, '$RABC123.txt'))
PY
touch -d "$stamp" "mnt/\$RECYCLE.BIN/$sid/"*
rm "mnt/Docs/deleted long named document.txt" "mnt/Docs/big deleted file.txt" "mnt/Pictures/deleted blue.png" \
   "mnt/Web/deleted page.html" "mnt/Archive/deleted bundle.zip" "mnt/Many/entry number 07 in a long list.txt"
rm -r "mnt/Old Folder"
umount mnt; rmdir mnt

# The whole disk, then the same disk with its partition table zeroed.
truncate -s $(((ntfsstart + ntfssize + 2048) * 512)) disk0.img
printf 'label: dos\nlabel-id: 0x4c4f5354\n%s,%s,c\n%s,%s,7\n' $fatstart $fatsize $ntfsstart $ntfssize | sfdisk -q disk0.img
dd if=fat.img of=disk0.img bs=512 seek=$fatstart conv=notrunc status=none
dd if=ntfs.img of=disk0.img bs=512 seek=$ntfsstart conv=notrunc status=none
rm fat.img ntfs.img
cp disk0.img disk1.img
dd if=/dev/zero of=disk1.img bs=1 seek=446 count=64 conv=notrunc status=none
# NTFS with 512-byte clusters, so that each file record spans two clusters.
truncate -s $(((2048 + 16 * 2048) * 512)) small-clusters.img
printf 'label: dos\n2048,%s,7\n' $((16 * 2048 - 2048)) | sfdisk -q small-clusters.img
truncate -s $(((16 * 2048 - 2048) * 512)) ntfs.img
mkntfs -F -Q -q -c 512 -H 255 -S 63 -L SMALLCLUSTERS --partition-start 2048 ntfs.img 2>/dev/null
mkdir -p mnt; ntfs-3g ntfs.img mnt
cp -rp files/small/. mnt/
rm "mnt/Letters/deleted letter.txt"
umount mnt; rmdir mnt
dd if=ntfs.img of=small-clusters.img bs=512 seek=2048 conv=notrunc status=none
rm ntfs.img
echo "$out/disk0.img:$out/disk1.img"

# ---- fat-ends.img (given only to the tests that scan it) ----
# An MBR disk whose one FAT32 partition (1 sector a cluster) holds a live file of 2,097,000 bytes,
# one 2 MB read's 4096 clusters with its last one not full, and a deleted file in the last six
# clusters of the volume (the next-free hint of FSInfo points there before it is written).
python3 - files/ends <<'PY'
import os, sys
d = sys.argv[1]; os.makedirs(d, exist_ok=True)
def text(tag, size):
    line = ('%s line ' % tag)
    return ''.join('%s%06d\n' % (line, i) for i in range(size // (len(line) + 7) + 1))[:size].encode()
open(os.path.join(d, 'two megabytes.txt'), 'wb').write(text('ends chunk', 2097000))
open(os.path.join(d, 'at the end.txt'), 'wb').write(text('ends last', 3000))
PY
touch -d "$stamp" files/ends/*
truncate -s $((40 * 2048 * 512)) fat.img
mkfs.vfat -F 32 -s 1 -h 2048 -n FATENDS -i 454E4453 fat.img >/dev/null
mcopy -m -i fat.img "files/ends/two megabytes.txt" "::/two megabytes.txt"
python3 - <<'PY'
import struct
with open('fat.img', 'r+b') as img:
    boot = img.read(512)
    reserved, fats, total, fatsize, fsinfo = struct.unpack_from('<H', boot, 14)[0], boot[16], struct.unpack_from('<I', boot, 32)[0], struct.unpack_from('<I', boot, 36)[0], struct.unpack_from('<H', boot, 48)[0]
    last = (total - reserved - fats * fatsize) // boot[13] + 1
    img.seek(fsinfo * 512 + 492); img.write(struct.pack('<I', last - 6))
PY
mcopy -m -i fat.img "files/ends/at the end.txt" "::/at the end.txt"
mdel -i fat.img "::/at the end.txt"
truncate -s $(((2048 + 40 * 2048) * 512)) fat-ends.img
printf 'label: dos\n2048,%s,c\n' $((40 * 2048)) | sfdisk -q fat-ends.img
dd if=fat.img of=fat-ends.img bs=512 seek=2048 conv=notrunc status=none
rm fat.img
# ---- label-and-bin.img (given only to the tests that name it) ----
# An MBR disk: partition 1 FAT32 with 4 KiB clusters, labelled TWO WORDS after 20 files, so that
# the label entry lies past the root cluster's first sector; partition 2 NTFS whose recycle bin
# holds a $I entry whose $R is gone, written before a whole $I/$R pair.
binfatsize=$((300 * 2048)); binntfsstart=$((2048 + binfatsize)); binntfssize=$((8 * 2048))
truncate -s $((binfatsize * 512)) fat.img
mkfs.vfat -F 32 -s 8 -h 2048 fat.img >/dev/null
for i in $(seq -w 1 20); do mcopy -i fat.img "files/ntfs/Many/entry number $i in a long list.txt" "::/FILE$i.TXT"; done
mlabel -i fat.img "::TWO WORDS"
truncate -s $((binntfssize * 512)) ntfs.img
mkntfs -F -Q -q -H 255 -S 63 -L BINDISK --partition-start $binntfsstart ntfs.img 2>/dev/null
mkdir -p mnt; ntfs-3g ntfs.img mnt
mkdir -p "mnt/\$RECYCLE.BIN/$sid"
python3 - "files/ntfs/Docs/notes.txt" "mnt/\$RECYCLE.BIN/$sid" <<'PY'
import sys, os, shutil
src, bin_ = sys.argv[1], sys.argv[2]
def info(path, size):
    return ((1).to_bytes(8, 'little') + size.to_bytes(8, 'little') + (133597000000000000).to_bytes(8, 'little')
            + path.encode('utf-16-le').ljust(520, b'\0'))
open(os.path.join(bin_, '$IAAA000.txt'), 'wb').write(info('C:\\Docs\\emptied.txt', 10))
open(os.path.join(bin_, '$IABC123.txt'), 'wb').write(info('C:\\Docs\\recycled notes.txt', os.path.getsize(src)))
shutil.copyfile(src, os.path.join(bin_, '$RABC123.txt'))
PY
touch -d "$stamp" "mnt/\$RECYCLE.BIN/$sid/"*
umount mnt; rmdir mnt
truncate -s $(((binntfsstart + binntfssize + 2048) * 512)) label-and-bin.img
printf 'label: dos\n2048,%s,c\n%s,%s,7\n' $binfatsize $binntfsstart $binntfssize | sfdisk -q label-and-bin.img
dd if=fat.img of=label-and-bin.img bs=512 seek=2048 conv=notrunc,sparse status=none
dd if=ntfs.img of=label-and-bin.img bs=512 seek=$binntfsstart conv=notrunc,sparse status=none
rm fat.img ntfs.img
# ---- records.img (given only to the tests that scan it): an MBR disk whose one NTFS partition
# (512-byte clusters) holds a recycled file of an older Windows (RECYCLER\<SID>\Dc1.txt, named in
# INFO2), "sparse.bin" (data, a hole, data) and "many runs.bin", one cluster of data then one of
# hole 1200 times, whose runs fill several extension records. ntfs-3g keeps part of them in the
# base record and puts the list of records outside it; here the base record is rewritten the way
# Windows keeps such a file: $STANDARD_INFORMATION, a resident $ATTRIBUTE_LIST and $FILE_NAME, and
# every $DATA extent in an extension record.
python3 - files/records <<'PY'
import os, sys
d = sys.argv[1]; os.makedirs(d, exist_ok=True)
open(os.path.join(d, 'sparse.bin'), 'wb').write(b'S' * 4096 + bytes(61440) + b'T' * 4096)
many = b''.join(('cluster %05d ' % c).encode().ljust(512, b'.') if c % 2 == 0 else bytes(512) for c in range(2400))
open(os.path.join(d, 'many runs.bin'), 'wb').write(many)
PY
touch -d "$stamp" files/records/*
truncate -s $(((2048 + 32 * 1024) * 512)) records.img
printf 'label: dos\n2048,%s,7\n' $((32 * 1024)) | sfdisk -q records.img
truncate -s $((32 * 1024 * 512)) ntfs.img
mkntfs -F -Q -q -c 512 -H 255 -S 63 -L RECORDS --partition-start 2048 ntfs.img 2>/dev/null
mkdir -p mnt; ntfs-3g ntfs.img mnt
python3 - files/records mnt <<'PY'
import os, struct, sys
src, mnt = sys.argv[1], sys.argv[2]
for name in ('sparse.bin', 'many runs.bin'):
    data = open(src + '/' + name, 'rb').read()
    with open(mnt + '/' + name, 'wb', buffering=0) as f:
        for c in range(0, len(data), 512):
            if any(data[c:c + 512]): f.seek(c); f.write(data[c:c + 512])
        f.truncate(len(data))
bin_ = mnt + '/RECYCLER/S-1-5-21-1004336348-1177238915-682003330-1000'
os.makedirs(bin_)
open(bin_ + '/Dc1.txt', 'w').write('recycled in an older Windows\n' * 40)
path = 'C:\\Docs\\old report.txt'
record = path.encode('ascii').ljust(260, b'\0') + struct.pack('<IIqI', 1, 2, 133597000000000000, 1160) + path.encode('utf-16-le').ljust(520, b'\0')
open(bin_ + '/INFO2', 'wb').write(struct.pack('<5I', 5, 0, 0, 800, 0) + record)
PY
touch -d "$stamp" mnt/*.bin
umount mnt; rmdir mnt
python3 - ntfs.img <<'PY'
import struct, sys
img = open(sys.argv[1], 'r+b')
boot = img.read(512)
cluster = struct.unpack_from('<H', boot, 11)[0] * boot[13]
mft = struct.unpack_from('<q', boot, 0x30)[0] * cluster
def read(n):
    img.seek(mft + n * 1024); r = bytearray(img.read(1024))
    usa = struct.unpack_from('<H', r, 4)[0]
    for i in (1, 2): r[i * 512 - 2:i * 512] = r[usa + 2 * i:usa + 2 * i + 2]
    return r
def write(n, r):
    usa = struct.unpack_from('<H', r, 4)[0]
    for i in (1, 2): r[usa + 2 * i:usa + 2 * i + 2] = r[i * 512 - 2:i * 512]; r[i * 512 - 2:i * 512] = r[usa:usa + 2]
    img.seek(mft + n * 1024); img.write(r)
def attrs(r):
    p = struct.unpack_from('<H', r, 20)[0]
    while struct.unpack_from('<I', r, p)[0] != 0xFFFFFFFF:
        n = struct.unpack_from('<I', r, p + 4)[0]; yield r[p:p + n]; p += n
def put(n, r, items):
    p = struct.unpack_from('<H', r, 20)[0]
    for i, a in enumerate(items):
        a = bytearray(a); struct.pack_into('<H', a, 14, i); r[p:p + len(a)] = a; p += len(a)
    r[p:p + 8] = b'\xff\xff\xff\xff\0\0\0\0'
    struct.pack_into('<IH', r, 24, p + 8, len(items)); struct.pack_into('<H', r, 40, len(items))
    write(n, r)
    return [(n, struct.unpack_from('<H', r, 16)[0], i) for i in range(len(items))]
# The base record of "many runs.bin": the one its $FILE_NAME's record points to.
for n in range(16, 200):
    r = read(n)
    fn = [a for a in attrs(r) if a[:4] == b'\x30\0\0\0'] if r[:4] == b'FILE' else []
    if fn and fn[0][24 + 66:24 + 66 + 26].decode('utf-16-le') == 'many runs.bin':
        name_rec, name_attr, base = n, fn[0], struct.unpack_from('<I', r, 32)[0]
        break
b = read(base)
si, alist, data = [a for a in attrs(b) if a[:4] in (b'\x10\0\0\0', b'\x20\0\0\0', b'\x80\0\0\0')]
assert alist[8] == 1 and data[8] == 1 and struct.unpack_from('<q', data, 16)[0] == 0
# The old list (non-resident, one run): its $DATA extents after the first stay where they are.
head = alist[struct.unpack_from('<H', alist, 32)[0]]
lcn = int.from_bytes(alist[struct.unpack_from('<H', alist, 32)[0] + 1 + (head & 15):][:head >> 4], 'little', signed=True)
img.seek(lcn * cluster); old = img.read(struct.unpack_from('<q', alist, 48)[0])
extents, p = [], 0
while p < len(old):
    if old[p:p + 4] == b'\x80\0\0\0' and struct.unpack_from('<q', old, p + 8)[0] > 0: extents.append(bytearray(old[p:p + 32]))
    p += struct.unpack_from('<H', old, p + 4)[0]
# The first extent goes to the record that held the name, the name to the base record.
first = put(name_rec, read(name_rec), [data])[0]
def entry(kind, vcn, ref):
    return struct.pack('<IHBBqIHHH', kind, 32, 0, 26, vcn, ref[0], 0, ref[1], ref[2]) + bytes(6)
value = entry(0x10, 0, (base, struct.unpack_from('<H', b, 16)[0], 0)) + entry(0x30, 0, (base, struct.unpack_from('<H', b, 16)[0], 2)) + entry(0x80, 0, first) + b''.join(extents)
resident = struct.pack('<IIBBHHHIHBB', 0x20, 24 + len(value), 0, 0, 24, 0, 0, len(value), 24, 0, 0) + value
put(base, b, [si, resident, name_attr])
PY
dd if=ntfs.img of=records.img bs=512 seek=2048 conv=notrunc status=none
rm ntfs.img
# ---- Images for the drive list and lost-disk tests (DriveListTests, ScanTests) ----
# gaps.img  an MBR disk: entry 1 a hidden FAT32 partition (type 1C, no drive letter), entry 2
#           empty, entry 3 a FAT32 partition (label AFTERGAP)
truncate -s $(((2048 + 2 * 16384 + 2048) * 512)) gaps.img
printf 'label: dos\nlabel-id: 0x47415053\ngaps.img1 : start=2048, size=16384, type=1c\ngaps.img3 : start=18432, size=16384, type=c\n' | sfdisk -q gaps.img
for p in "2048 HIDDEN 5EC12E7D" "18432 AFTERGAP 0AF7E6A9"; do
  set -- $p
  truncate -s $((16384 * 512)) part.img
  mkfs.vfat -F 32 -s 1 -h $1 -n $2 -i $3 part.img >/dev/null 2>&1
  dd if=part.img of=gaps.img bs=512 seek=$1 conv=notrunc status=none
done
rm part.img
# lost-boot.img  disk0.img with its partition table zeroed and its FAT32 partition gone; an
#           extended boot record at sector 2048 still names the NTFS partition (at 83968), whose
#           boot sector is zeroed (its backup copy in the partition's last sector remains)
cp disk0.img lost-boot.img
dd if=/dev/zero of=lost-boot.img bs=512 seek=$fatstart count=$fatsize conv=notrunc status=none
python3 - lost-boot.img $fatstart $ntfsstart $ntfssize <<'PY'
import sys, struct
name, ebr, start, size = sys.argv[1], *map(int, sys.argv[2:])
with open(name, 'r+b') as img:
    img.seek(446); img.write(bytes(64))
    img.seek(start * 512); img.write(bytes(512))
    entry = bytes([0, 0, 0, 0, 7, 0, 0, 0]) + struct.pack('<II', start - ebr, size)
    img.seek(ebr * 512 + 446); img.write(entry + bytes(48) + b'\x55\xaa')
PY
# ---- same-names.img (a disk of its own, given only to the test that recovers from it) ----
# An MBR disk whose FAT32 partition holds the same names in two folders: "to_do" (no extension)
# and "list.b_c" (a "_" after the dot), so that recovering by file type puts each pair in one folder.
mkdir -p files/same
for d in One Two; do
  mkdir -p files/same/$d
  printf '%s to do\n' $d > files/same/$d/to_do
  printf '%s list\n' $d > files/same/$d/list.b_c
done
find files/same -exec touch -d "$stamp" {} +
truncate -s $((fatsize * 512)) fat.img
mkfs.vfat -F 32 -s 1 -h $fatstart -n SAMENAMES -i 5A4D4E53 fat.img >/dev/null
mmd -i fat.img ::/One ::/Two
for p in One/to_do One/list.b_c Two/to_do Two/list.b_c; do mcopy -m -i fat.img "files/same/$p" "::/$p"; done
truncate -s $(((fatstart + fatsize) * 512)) same-names.img
printf 'label: dos\n%s,%s,c\n' $fatstart $fatsize | sfdisk -q same-names.img
dd if=fat.img of=same-names.img bs=512 seek=$fatstart conv=notrunc status=none
rm fat.img
