#!/usr/bin/env bash
# Runs the mail services under mono-service, with MONO_IOMAP=all for the Windows paths their code
# joins: MelleRio (003) files the mail of the POP3 mailbox, ValreRa (004) sends the notifications
# queued in the audit log. Both read their settings from the registry key that their app.config
# names (HKEY_LOCAL_MACHINE\SOFTWARE\AlreRen\IxneNix; Mono keeps it under /etc/mono/registry).
#   run/services.sh          sets the registry values below and starts both services
#   run/services.sh config   stops both and sets the registry values (for tests/MailServiceTests)
#   run/services.sh stop     stops both
# Needs the build, the SQL Server stand-in (run/sqlserver.sh) and the mail servers (run/mail.sh).
# Logs: TempFolder/MelleRioLog.txt and ValreRaLog.txt.
cd "$(dirname "$0")/.."
mkdir -p run/.state
for s in MelleRio ValreRa; do
    if [ -f run/.state/$s.lock ]; then kill "$(cat run/.state/$s.lock)" 2>/dev/null; rm -f run/.state/$s.lock; fi
done
[ "$1" = stop ] && exit 0
# DSN, SiteID and Region as the site's Web.config; the mail servers of run/mail.sh (MultiPOP3=1
# takes the POP3 accounts from tbl_POP3 instead, which a new database seeds with the same one)
csharp -e 'var k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\AlreRen\IxneNix"); string l;
while ((l = Console.ReadLine()) != null) { int i = l.IndexOf("="); k.SetValue(l.Substring(0, i), l.Substring(i + 1)); } k.Close();' <<V
DSN=Server=127.0.0.1,1433;Database=IxneNix;User ID=sa;Password=ixnenix
REFRESH=10
SiteID=1
Region=1
TempFolder=$PWD/run/.state/services
MaxLogFileSize=204800
ErrorEmail=admin@localhost
POP3Server=127.0.0.1
POP3Profile=mellerio
POP3Password=mellerio
MultiPOP3=0
ProcessMailBody=0
AppendAction=0
SMTPServer=127.0.0.1
SMTPServer2=127.0.0.1
BCCAddress=
MailFormat=1
ActionEscalation=1
SMTPLog=0
V
[ "$1" = config ] && exit 0
MONO_IOMAP=all mono-service -d:MelleRio/bin -l:"$PWD/run/.state/MelleRio.lock" MelleRio.exe
MONO_IOMAP=all mono-service -d:ValreRa/bin -l:"$PWD/run/.state/ValreRa.lock" ValreRa.exe
echo "services: MelleRio, ValreRa (logs in run/.state/services)"
