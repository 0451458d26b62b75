# make test: builds the native stand-ins, every project, and runs all the tests under Xvfb.
# make run-PROGRAM (CSSample, CSSamplePI, VBSample, VBSamplePI): starts that program under Mono,
# in this folder, where it writes its BMP.
export LD_LIBRARY_PATH := $(CURDIR)/stubs/bin$(if $(LD_LIBRARY_PATH),:$(LD_LIBRARY_PATH))
XUNIT := $(or $(NUGET_PACKAGES),$(HOME)/.nuget/packages)/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
TESTS := tests/CSharpTests/bin/Debug/net48/CSharpTests.dll tests/VBTests/bin/Debug/net48/VBTests.dll

CSSample := 001_CSSample/src/bin/Debug/net48/CSSample.exe
CSSamplePI := 002_Scanner/src/CSSamplePI/bin/Debug/net48/CSSamplePI.exe
VBSamplePI := 003_VBSamplePI/src/bin/Debug/net48/VBSamplePI.exe
VBSample := 004_VBSample/src/bin/Debug/net48/VBSample.exe

.PHONY: stubs build test run-%

stubs:
	mkdir -p stubs/bin
	gcc -Wall -shared -fPIC -o stubs/bin/DPORT487.DLL stubs/dport487.c
	cp stubs/bin/DPORT487.DLL stubs/bin/DPORT487.dll
	gcc -Wall -shared -fPIC -o stubs/bin/libkernel32.so stubs/kernel32.c -ldl

build: stubs
	dotnet build All.slnx

test: build
	xvfb-run -a -s "-screen 0 1024x768x24" sh -c 'rc=0; for t in $(TESTS); do mono $(XUNIT) $$t || rc=1; done; exit $$rc'

run-%: build
	mono $($*)
