#!/bin/sh
# Stand-in for odd-diags.exe, the drive vendor's optical-drive diagnostic console tool, which the optical drive check
# starts as "odd-diags.exe -debug=true -subtest=<name> -DeviceID=ODD<n> ..." and whose output lines it parses.
# It appends "odd-diags.exe <arguments>" to the file named by IXVEVO_STUB_LOG, then answers from the drive file named by
# IXVEVO_ODD_DIAGS: one "<subtest> <outcome>" a line, the outcome a failure code (the drive fails the subtest with it)
# or "hang" (the tool stops answering, so the caller's timeout ends it). A subtest the file does not list passes.
printf "%s\n" "odd-diags.exe $*" >> "${IXVEVO_STUB_LOG:-/dev/null}"
subtest=""
for arg in "$@"; do
  case "$arg" in -subtest=*) subtest="${arg#-subtest=}" ;; esac
done
outcome=""
if [ -n "$IXVEVO_ODD_DIAGS" ] && [ -f "$IXVEVO_ODD_DIAGS" ]; then
  outcome=$(awk -v s="$subtest" '$1 == s { print $2; exit }' "$IXVEVO_ODD_DIAGS")
fi
echo "LogMessage Subtests Running $subtest"
echo "UpdatePercentage 50"
case "$outcome" in
  "")   echo "UpdatePercentage 100"
        echo "LogMessage Subtests Test passed $subtest" ;;
  hang) exec sleep 3600 ;;
  *)    echo "TestFailed $outcome" ;;
esac
echo "EndOfTest"
