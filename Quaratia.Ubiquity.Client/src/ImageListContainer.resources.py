# Writes ImageListContainer.resources beside this script: the twelve image lists ImageListContainer
# reads, each an ImageListStreamer of 24 blank (transparent) placeholder images, in the binary
# format of System.Resources.ResourceReader.
import os, struct

LISTS = [("_BaseMenuImageList", 16), ("_PageTreeImageList", 16), ("_TextEditImageList", 16),
	("_PageTreeToolbarImageList", 20), ("_LinkEditorToolbarImageList", 20), ("_PropertyTreeToolbarImageList", 20),
	("_PageTreeMenuImageList", 16), ("_LinkEditorMenuImageList", 16), ("_LibraryExplorerToolbarImageList", 20),
	("_ToolboxImageList", 16), ("_LibraryIconsImageList", 24), ("_WireframeMenuImageList", 16)]
COUNT = 24
COLUMNS = 4
WINFORMS = "System.Windows.Forms, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"

def enc7(n):
	out = b""
	while n >= 0x80:
		out += bytes([n & 0x7F | 0x80]); n >>= 7
	return out + bytes([n])

def lps(s):
	b = s.encode("utf-8"); return enc7(len(b)) + b

def bitmap_file(width, height, bits, palette, data):
	info = struct.pack("<IiiHHIIiiII", 40, width, height, 1, bits, 0, 0, 3780, 3780, 0, 0)
	offset = 14 + 40 + len(palette)
	return struct.pack("<2sIHHI", b"BM", offset + len(data), 0, 0, offset) + info + palette + data

def image_list(size):
	# ImageList_Write layout: a header, the images tiled COLUMNS across in a 32-bit bitmap, then
	# their 1-bit mask (all set: transparent); run-length pairs (count, byte) after 'MSFt'
	width, height = size * COLUMNS, size * ((COUNT + COLUMNS - 1) // COLUMNS)
	raw = struct.pack("<HHHHHHHIH4h", 0x4C49, 0x101, COUNT, COUNT, 4, size, size, 0xFFFFFFFF, 0x21, -1, -1, -1, -1) \
		+ bitmap_file(width, height, 32, b"", b"\0" * (width * height * 4)) \
		+ bitmap_file(width, height, 1, b"\0\0\0\0\xff\xff\xff\0", b"\xff" * ((width + 31) // 32 * 4 * height))
	out = bytearray(b"MSFt"); i = 0
	while i < len(raw):
		j = i
		while j < len(raw) and j - i < 255 and raw[j] == raw[i]:
			j += 1
		out += bytes([j - i, raw[i]]); i = j
	return bytes(out)

def streamer(data):
	# BinaryFormatter graph of an ImageListStreamer whose "Data" member holds data
	return (struct.pack("<BiiII", 0, 1, -1, 1, 0)
		+ b"\x0c" + struct.pack("<i", 2) + lps(WINFORMS)
		+ b"\x05" + struct.pack("<i", 1) + lps("System.Windows.Forms.ImageListStreamer") + struct.pack("<i", 1) + lps("Data")
		+ b"\x07\x02" + struct.pack("<i", 2)
		+ b"\x09" + struct.pack("<i", 3)
		+ b"\x0f" + struct.pack("<iiB", 3, len(data), 2) + data
		+ b"\x0b")

def name_hash(key):
	h = 5381
	for c in key:
		h = (((h << 5) + h) & 0xFFFFFFFF) ^ ord(c)
	return struct.unpack("<i", struct.pack("<I", h))[0]

names = [n + ".ImageStream" for n, s in LISTS]
# type code 0x40: the first (only) type of the type table
datas = [enc7(0x40) + streamer(image_list(s)) for n, s in LISTS]
reader = lps("System.Resources.ResourceReader, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089") \
	+ lps("System.Resources.RuntimeResourceSet")
out = struct.pack("<Iii", 0xBEEFCACE, 1, len(reader)) + reader
out += struct.pack("<iii", 2, len(names), 1) + lps("System.Windows.Forms.ImageListStreamer, " + WINFORMS)
while len(out) % 8:
	out += b"PAD"[len(out) % 3:len(out) % 3 + 1]
namesec = b""; positions = {}; offset = 0
for n, data in zip(names, datas):
	positions[n] = len(namesec)
	u = n.encode("utf-16-le")
	namesec += enc7(len(u)) + u + struct.pack("<i", offset)
	offset += len(data)
order = sorted(names, key=name_hash)
out += b"".join(struct.pack("<i", name_hash(n)) for n in order)
out += b"".join(struct.pack("<i", positions[n]) for n in order)
out += struct.pack("<i", len(out) + 4 + len(namesec)) + namesec + b"".join(datas)
open(os.path.join(os.path.dirname(os.path.abspath(__file__)), "ImageListContainer.resources"), "wb").write(out)
