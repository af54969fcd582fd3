#!/usr/bin/env bash
# Stand-in for the update service's version that writes the Service Assistant's event-log entries
# (progress, notifications, acknowledgement requests), which is not in this repository. Writes one
# entry to the product's event log through the Service Assistant's own library, for a try (use the
# tray's MONO_EVENTLOG_TYPE):
#   send-entry.sh progress PROGRAM STATUS PERCENT [VERSION]   e.g. progress PCJIMSJury Updating 40 2.0
#   send-entry.sh notify TITLE TEXT [SECONDS]
#   send-entry.sh ask [ID]                                     an acknowledgement request
set -euo pipefail
exe=$(dirname "$0")/../../004_OBVOTIX/src/bin/Release/net48/OBVOTIXNotificationArea.exe
ns=OBVOTIX.EventLog
case "${1:-}" in
  progress) code="$ns.UpdateProgressEventMessage.SendProgress($ns.ServiceLogs.OBVOTIXService, OBVOTIXSharedModules.GALProgramOption.$2, $ns.UpdateProgressEventMessage.ProgressStatus.$3, $4, \"${5:-}\", \"\");" ;;
  notify) code="new $ns.UpdateNotificationEventMessage($ns.ServiceLogs.OBVOTIXService) { Title = \"$2\", Message = \"$3\", TimeoutSeconds = ${4:-30} }.Send();" ;;
  ask) code="new $ns.UpdateAcknowledgementEventMessage($ns.ServiceLogs.OBVOTIXService, \"${2:-$RANDOM}\", false, $ns.UpdateAcknowledgementEventMessage.AcknowledgementEventMessageTypes.ACKNOWLEDGEMENT_REQUEST).Send();" ;;
  *) echo "usage: $0 progress|notify|ask ..." >&2; exit 2 ;;
esac
csharp -r:"$exe" -e "$code"
