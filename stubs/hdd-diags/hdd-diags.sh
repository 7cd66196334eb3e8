#!/bin/sh
# Stand-in for the drive vendor's hard-drive test tool (hdd-diags.exe), which tests a physical drive
# and writes one subtest's result XML:  hdd-diags.exe -subtest=N -DeviceID=HDD<n> -ResultFile="<file>"
# The outcome of each drive comes from IXVEVO_HDD_DIAGS, entries "HDD<n>=<result code hex>[,<warranty ID>]"
# separated by spaces ("HDD<n>=none" writes no result); a drive not named passes (code 0) without a
# warranty ID. Logs "hdd-diags.exe <args>" to IXVEVO_STUB_LOG like the other stand-ins.
printf "%s\n" "$(basename "$0") $*" >> "${IXVEVO_STUB_LOG:-/dev/null}"
for a in "$@"; do
  case "$a" in
    -subtest=*) subtest=${a#*=} ;;
    -DeviceID=*) device=${a#*=} ;;
    -ResultFile=*) file=$(printf "%s" "${a#*=}" | tr -d '"' | tr '\\' /) ;;
  esac
done
outcome=0
for e in $IXVEVO_HDD_DIAGS; do
  case "$e" in "$device="*) outcome=${e#*=} ;; esac
done
[ "$outcome" = none ] && exit 0
code=${outcome%%,*}
warranty=""
case "$outcome" in *,*) warranty=${outcome#*,} ;; esac
status=Passed
[ "$code" = 0 ] || status=Failed
now=$(date +%Y-%m-%dT%H:%M:%S)
cat > "$file" <<XML
<?xml version="1.0" encoding="utf-8"?>
<diagResults>
  <diagModule name="hdd-diags" description="Hard drive subtest $subtest" version="1.0" Web_address="" Priority="1" CLS_ID="">
    <_1>
      <TestStartTime>$now</TestStartTime>
      <TestCompletionOfTime>$now</TestCompletionOfTime>
      <TestState>Completed</TestState>
      <PercentComplete>100</PercentComplete>
      <EstimatedTimeOfPerforming>0</EstimatedTimeOfPerforming>
      <TestResult>
        <_1>0</_1>
        <_2>Subtest $subtest</_2>
        <_3>$code</_3>
        <_4>$status</_4>
        <_6>1</_6>
        <_7>$device</_7>
        <_80>$warranty</_80>
        <_90>$subtest,${device#HDD}</_90>
      </TestResult>
    </_1>
  </diagModule>
</diagResults>
XML
exit 0
