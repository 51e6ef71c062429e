# Builds the display stand-in in stubs/ and both programs, runs the tests (make test) or starts
# ALSMCSET (make run). Both programs need MONO_IOMAP=all, since the code joins paths with "\", and
# the stand-in's library on LD_LIBRARY_PATH.
export MONO_IOMAP := all
export LD_LIBRARY_PATH := $(CURDIR)/stubs

test: stubs
	dotnet test 001_ALSMCSET/tests
	dotnet test 002_ALSMC/tests

run: stubs
	dotnet build 001_ALSMCSET/src
	mono 001_ALSMCSET/src/bin/Debug/net48/ALSMCSET.exe

stubs: stubs/libuser32.so

stubs/libuser32.so: stubs/display.c
	gcc -shared -fPIC -Wall -o $@ $<
	ln -sf libuser32.so stubs/libUser32.so
	ln -sf libuser32.so stubs/libkernel32.so

.PHONY: test run stubs
