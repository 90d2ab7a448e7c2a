#!/usr/bin/env bash
# Makes the sample disk images that the tests and the start command use, in the folder given
# (default: tests/images). The files copied into them are kept under <folder>/files, so a test can
# compare what the program recovers with the originals.
#   disk0.img  an MBR disk: partition 1 FAT32 (label FATDISK), partition 2 NTFS (label NTFSDISK)
#   disk1.img  the same disk with its partition table zeroed (a disk whose partitions are lost)
#   small-clusters.img  an MBR disk whose one NTFS partition has 512-byte clusters, smaller than its
#              1 KiB file records (given only to the tests that scan it)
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
