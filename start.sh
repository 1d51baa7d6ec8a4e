#!/bin/sh
# Starts AP306 on this machine under Mono. The work folder (setting SYS/AP7/WorkDir) is ./work, the
# database DAT/AP7.db is made from DAT/schema.sql when there is none, and the program is built
# into EXE/ when it is not there. The user and group come from the launcher's settings SYS/ID/UserID
# and SYS/ID/GrpID: AP306_USER and AP306_GROUP set them here.
set -e
cd "$(dirname "$0")"
[ -f EXE/AP306.exe ] || dotnet build src >/dev/null
[ -f DAT/AP7.db ] || python3 -c "import sqlite3; sqlite3.connect('DAT/AP7.db').executescript(open('DAT/schema.sql', encoding='utf-8').read())"
mkdir -p work
csharp -r:Microsoft.VisualBasic -e "
Microsoft.VisualBasic.Interaction.SaveSetting(\"SYS\", \"AP7\", \"WorkDir\", \"$PWD/work\");
if (\"${AP306_USER:-}\" != \"\") Microsoft.VisualBasic.Interaction.SaveSetting(\"SYS\", \"ID\", \"UserID\", \"${AP306_USER:-}\");
if (\"${AP306_GROUP:-}\" != \"\") Microsoft.VisualBasic.Interaction.SaveSetting(\"SYS\", \"ID\", \"GrpID\", \"${AP306_GROUP:-}\");" >/dev/null
MONO_IOMAP=all exec mono EXE/AP306.exe "$@"
