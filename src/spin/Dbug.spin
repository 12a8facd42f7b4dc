'' Dbug: the board side of the IDE's debugger, for a program that declares
''   OBJ  Dbug : "Dbug"
'' The debug lines the IDE adds call getstart, which hands the IDE the mailbox: +0 go, +4 the
'' breakpoint line, +8 the command. The stream then carries the method stack (20 bytes) and the
'' line where the program stands.
DAT
  mailbox long 0, 0, 0
  stack   byte 0[20]
  here    long 0

PUB getstart(obj)
  return @mailbox
