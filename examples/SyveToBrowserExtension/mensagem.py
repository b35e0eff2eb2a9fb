#!/usr/bin/env python3
"""The browser's side of native messaging: a message is a 4-byte little-endian length, then UTF-8 JSON.
  mensagem.py escrever '{"inputCommand":"VerVersao","tabId":1}'   frames each argument to stdout
  mensagem.py ler                                                prints each framed answer from stdin
"""
import struct, sys

if sys.argv[1] == "escrever":
    for msg in sys.argv[2:]:
        dados = msg.encode("utf-8")
        sys.stdout.buffer.write(struct.pack("<I", len(dados)) + dados)
else:
    while len(cab := sys.stdin.buffer.read(4)) == 4:
        print(sys.stdin.buffer.read(struct.unpack("<I", cab)[0]).decode("utf-8"))
