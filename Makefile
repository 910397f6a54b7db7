# make test: builds the driver and runs its tests against the stand-in calibrator.
# make run PORT=5 CAL="id=A123 1=0.15": the example host, joined to the stand-in calibrator on COM<PORT>.
PORT ?= 5
CAL ?=
ENV = LD_PRELOAD=$(CURDIR)/stubs/ptymodem.so LD_LIBRARY_PATH=$(CURDIR)/stubs MONO_IOMAP=all
BUILD = dotnet build --nologo -v q

stubs/ptymodem.so: stubs/ptymodem.c
	gcc -shared -fPIC -o $@ $< -ldl

stubs/libkernel32.so: stubs/kernel32.c
	gcc -shared -fPIC -o $@ $<

test: stubs/ptymodem.so stubs/libkernel32.so
	$(ENV) dotnet test tests

run: stubs/ptymodem.so stubs/libkernel32.so
	$(BUILD) example
	$(BUILD) stubs/Calibrator
	cd example/bin/Debug/net48 && rm -f COM$(PORT) && \
	{ socat pty,raw,echo=0,link=COM$(PORT) EXEC:"mono $(CURDIR)/stubs/Calibrator/bin/Debug/net48/Calibrator.exe $(CAL)" & \
	  while [ ! -e COM$(PORT) ] && kill -0 $$! 2>/dev/null; do sleep 0.1; done; \
	  $(ENV) mono Example.exe; kill $$!; }

.PHONY: test run
