/*
 * Gives managed code pointer-level access to native object layouts: small error_code and
 * error_condition helpers, fixed-offset field readers for traffic, subdomain and device records,
 * media clock stubs, and three vector types holding 32-, 100- and 68-byte elements. Each vector is
 * three 32-bit pointers: the first element at offset 0, one past the last at 4, and the end of
 * storage at 8. Size, capacity and free space are byte differences divided by the element size. To
 * append, Allocate gets raw storage, @new hands back a slot address, CopyConstruct fills the slot,
 * and the last pointer moves only after the copy succeeds. The list wrappers read the same
 * three-pointer layout shifted by four bytes.
 */
using System;
using System.Runtime.InteropServices;


internal partial class Module1 {

        /// <summary>
        /// Copies the exception pointer held in _Rhs into t through __ExceptionPtrCopy, then
        /// returns t so assignments can be chained.
        /// </summary>
        [System.Runtime.CompilerServices.SpecialName]
        internal static unsafe std.exception_ptr* Assign(std.exception_ptr* t, std.exception_ptr* _Rhs) {
            Module1.__ExceptionPtrCopy(t, _Rhs);
            return t;
        }

        /// <summary>
        /// Placement form: it allocates nothing and hands back _Where, so the object is built at an
        /// address the caller already owns. The size argument is ignored. PushBack uses it to place
        /// a new element at the vector's last pointer.
        /// </summary>
        internal static unsafe void* @new(uint __unnamed000, void* _Where) {
            return _Where;
        }

        internal static unsafe void delete(void* A_0, void* A_1) {
        }

        internal static unsafe void Adopt(std._Iterator_base0* t, void* A_0) {
        }

        /// <summary>
        /// Zeroes both 32-bit words of t before CopyIteratorBase runs, so t does not start from
        /// leftover bytes.
        /// </summary>
        [System.Runtime.CompilerServices.SpecialName]
        internal static unsafe std._Iterator_base12* InitCopy(std._Iterator_base12* t, std._Iterator_base12* _Right) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            Module1.CopyIteratorBase(t, _Right);
            return t;
        }

        /// <summary>
        /// Empty: nothing is released and the two words are left as they are.
        /// </summary>
        internal static unsafe void Destroy(std._Iterator_base12* t) {
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal static unsafe std.StatelessHelperA* Assign(std.StatelessHelperA* t, std.StatelessHelperA* A_0) {
            return t;
        }

        /// <summary>
        /// Casts t to exception and forwards to that Destroy. The system_error and ios_base.failure
        /// overloads below do the same.
        /// </summary>
        internal static unsafe void Destroy(std.runtime_error* t) {
            Module1.Destroy((std.exception*)t);
        }

        /// <summary>
        /// Categories are compared by address, so two error_category pointers are equal only when
        /// they refer to the same object.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool Equals(std.error_category* t, std.error_category* _Right) {
            return (byte)((t == _Right) ? 1 : 0) != 0;
        }

        /// <summary>
        /// error_code keeps its int value at offset 0 and its category pointer at offset 4.
        /// GetValue and GetCategory each read one of those two words.
        /// </summary>
        internal static unsafe int GetValue(std.error_code* t) {
            return *(int*)t;
        }

        internal static unsafe std.error_category* GetCategory(std.error_code* t) {
            return *(std.error_category**)checked(unchecked((nint)t + 4));
        }

        /// <summary>
        /// Writes the value and the category into the two words of t and returns t. _Cat is not
        /// checked, so a null category is stored as given.
        /// </summary>
        internal static unsafe std.error_condition* InitErrorCondition(std.error_condition* t, int _Val, std.error_category* _Cat) {
            *(int*)t = _Val;
            *(std.error_category**)checked(unchecked((nint)t + 4)) = _Cat;
            return t;
        }

        /// <summary>
        /// error_condition uses the same layout as error_code: the value at offset 0 and the
        /// category pointer at offset 4.
        /// </summary>
        internal static unsafe int GetValue(std.error_condition* t) {
            return *(int*)t;
        }

        internal static unsafe std.error_category* GetCategory(std.error_condition* t) {
            return *(std.error_category**)checked(unchecked((nint)t + 4));
        }

        /// <summary>
        /// Both the category pointer and the value must match. For example, value 5 in category A
        /// equals value 5 in A, but not value 5 in B.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool Equals(std.error_condition* t, std.error_condition* _Right) {
            int result;
            if ((byte)((*(std.error_category**)checked(unchecked((nint)t + 4)) == *(std.error_category**)checked(unchecked((nint)_Right + 4))) ? 1 : 0) != 0 && *(int*)t == *(int*)_Right) {
                result = 1;
            } else {
                result = 0;
            }
            return (byte)result != 0;
        }

        internal static unsafe std.error_condition* DefaultErrorCondition(std.error_category* t, std.error_condition* @as, int _Errval) {
            *(int*)@as = _Errval;
            *(std.error_category**)checked(unchecked((nint)@as + 4)) = t;
            return @as;
        }

        /// <summary>
        /// True only when _Code belongs to category t and its value equals _Errval. A code from
        /// another category with the same number gives false.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool IsEquivalent(std.error_category* t, std.error_code* _Code, int _Errval) {
            int result;
            if ((byte)((t == *(std.error_category**)checked(unchecked((nint)_Code + 4))) ? 1 : 0) != 0 && *(int*)_Code == _Errval) {
                result = 1;
            } else {
                result = 0;
            }
            return (byte)result != 0;
        }

        internal static unsafe void Destroy(std.system_error* t) {
            Module1.Destroy((std.exception*)t);
        }

        internal static unsafe void Destroy(std.ios_base.failure* t) {
            Module1.Destroy((std.exception*)t);
        }

        internal static unsafe std._Ignore* Init(std._Ignore* t) {
            return t;
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal static unsafe std.StatelessHelperB* Assign(std.StatelessHelperB* t, std.StatelessHelperB* A_0) {
            return t;
        }

        /// <summary>
        /// The four traffic readers take the 32-bit words at offsets 4, 8, 12 and 16 of the record
        /// and reinterpret them as unsigned. A stored -1 therefore reads back as 4294967295.
        /// </summary>
        internal static unsafe uint GetTrafficField1(OmneoArniTraffic* t) {
            return (uint)(*(int*)checked(unchecked((nint)t + 4)));
        }

        internal static unsafe uint GetTrafficField2(OmneoArniTraffic* t) {
            return (uint)(*(int*)checked(unchecked((nint)t + 8)));
        }

        internal static unsafe uint GetTrafficField3(OmneoArniTraffic* t) {
            return (uint)(*(int*)checked(unchecked((nint)t + 12)));
        }

        internal static unsafe uint GetTrafficField4(OmneoArniTraffic* t) {
            return (uint)(*(int*)checked(unchecked((nint)t + 16)));
        }

        /// <summary>
        /// Returns the address of an embedded OcaString, not a copy. The subdomain record holds its
        /// strings at offsets 4 and 36, 32 bytes apart, the same stride the string vector uses.
        /// </summary>
        internal static unsafe OcaString* GetSubdomainText1(OmneoDnsSubdomain* t) {
            return (OcaString*)checked(unchecked((nint)t + 4));
        }

        internal static unsafe OcaString* GetSubdomainText2(OmneoDnsSubdomain* t) {
            return (OcaString*)checked(unchecked((nint)t + 36));
        }

        /// <summary>
        /// The device record holds three embedded strings at offsets 4, 36 and 68. The returned
        /// pointers point into the record, so they are only usable while the record itself is.
        /// </summary>
        internal static unsafe OcaString* GetDeviceText1(OmneoRedundantUnicastDevice* t) {
            return (OcaString*)checked(unchecked((nint)t + 4));
        }

        internal static unsafe OcaString* GetDeviceText2(OmneoRedundantUnicastDevice* t) {
            return (OcaString*)checked(unchecked((nint)t + 36));
        }

        internal static unsafe OcaString* GetDeviceText3(OmneoRedundantUnicastDevice* t) {
            return (OcaString*)checked(unchecked((nint)t + 68));
        }

        /// <summary>
        /// The unicast clock refuses type and rate changes: both setters return InvalidRequest and
        /// leave the object untouched.
        /// </summary>
        internal static unsafe OcaStatus SetClockType(OmneoArniAgent.OmneoArniUnicastMediaClock* t, OcaMediaClockType A_0) {
            return OcaStatus.InvalidRequest;
        }

        internal static unsafe OcaStatus SetClockRate(OmneoArniAgent.OmneoArniUnicastMediaClock* t, OcaMediaClockRate* A_0) {
            return OcaStatus.InvalidRequest;
        }

        /// <summary>
        /// Copies the lock state stored at offset 116 of the clock object into *state and returns
        /// OK with no other check. The multicast clock reads the same offset.
        /// </summary>
        internal static unsafe OcaStatus GetClockLockState(OmneoArniAgent.OmneoArniUnicastMediaClock* t, OcaMediaClockLockState* state) {
            *(OcaMediaClockLockState*)state = *(OcaMediaClockLockState*)checked(unchecked((nint)t + 116));
            return OcaStatus.OK;
        }

        /// <summary>
        /// Returns NotImplemented, a different status from the InvalidRequest of the two setters
        /// above, and changes nothing.
        /// </summary>
        internal static unsafe OcaStatus SetClockDomainId(OmneoArniAgent.OmneoArniUnicastMediaClock* t, ushort A_0) {
            return OcaStatus.NotImplemented;
        }

        /// <summary>
        /// The multicast setters match the unicast ones: type and rate changes are refused with
        /// InvalidRequest.
        /// </summary>
        internal static unsafe OcaStatus SetClockType(OmneoArniAgent.OmneoArniMulticastMediaClock* t, OcaMediaClockType A_0) {
            return OcaStatus.InvalidRequest;
        }

        internal static unsafe OcaStatus SetClockRate(OmneoArniAgent.OmneoArniMulticastMediaClock* t, OcaMediaClockRate* A_0) {
            return OcaStatus.InvalidRequest;
        }

        internal static unsafe OcaStatus GetClockLockState(OmneoArniAgent.OmneoArniMulticastMediaClock* t, OcaMediaClockLockState* state) {
            *(OcaMediaClockLockState*)state = *(OcaMediaClockLockState*)checked(unchecked((nint)t + 116));
            return OcaStatus.OK;
        }

        internal static unsafe OcaStatus SetClockDomainId(OmneoArniAgent.OmneoArniMulticastMediaClock* t, ushort A_0) {
            return OcaStatus.NotImplemented;
        }

        /// <summary>
        /// Assigns the base-interface part through the interface Assign first, then copies the
        /// 32-bit word at offset 4 from A_0, and returns t.
        /// </summary>
        internal static unsafe OmneoArniAgent.OmneoArniNotificationEventHandler* Assign(OmneoArniAgent.OmneoArniNotificationEventHandler* t, OmneoArniAgent.OmneoArniNotificationEventHandler* A_0) {
            Module1.Assign((OmneoArniHelper.IOmneoArniNotificationEventHandler*)t, (OmneoArniHelper.IOmneoArniNotificationEventHandler*)A_0);
            *(int*)checked(unchecked((nint)t + 4)) = *(int*)checked(unchecked((nint)A_0 + 4));
            return t;
        }

        /// <summary>
        /// Destroying either clock type treats t as its OcaMediaClock base and forwards to that
        /// Destroy.
        /// </summary>
        internal static unsafe void Destroy(OmneoArniAgent.OmneoArniUnicastMediaClock* t) {
            Module1.Destroy((OcaMediaClock*)t);
        }

        internal static unsafe void Destroy(OmneoArniAgent.OmneoArniMulticastMediaClock* t) {
            Module1.Destroy((OcaMediaClock*)t);
        }

        /// <summary>
        /// The list holds the vector's first and last pointers at offsets 4 and 8. The count is
        /// (last - first) &gt;&gt; 5 for 32-byte strings, so 96 bytes gives 3. The cast to ushort
        /// keeps only the low 16 bits.
        /// </summary>
        internal static unsafe ushort Count(CompactStringList* t) {
            return (ushort)(unchecked((*(int*)checked(unchecked((nint)t + 4 + 4)) - *(int*)checked(unchecked((nint)t + 4))) >> 5));
        }

        /// <summary>
        /// Returns first + position*32 with no range check, so position must be below Count. For
        /// first 0x1000 and position 2, the result is 0x1040.
        /// </summary>
        internal static unsafe OcaString* Item(CompactStringList* t, ushort position) {
            return (OcaString*)checked(unchecked((nint)position * 32) + *(int*)checked(unchecked((nint)t + 4)));
        }

        /// <summary>
        /// All three pointers start at zero, so an empty vector has first == last == end, and Size,
        /// Capacity and UnusedCapacity all give 0.
        /// </summary>
        internal static unsafe std.StringVector* InitEmpty(std.StringVector* t) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            *(int*)checked(unchecked((nint)t + 8)) = 0;
            return t;
        }

        /// <summary>
        /// Tidy does the release of the elements and storage.
        /// </summary>
        internal static unsafe void Destroy(std.StringVector* t) {
            Module1.Tidy(t);
        }

        /// <summary>
        /// The begin and end iterators copy the first (offset 0) and last (offset 4) pointers.
        /// Walking from begin with Increment until NotEquals returns false visits each element
        /// once.
        /// </summary>
        internal static unsafe std.StringIterator* GetBegin(std.StringVector* t, std.StringIterator* @as) {
            *(int*)@as = *(int*)t;
            return @as;
        }

        internal static unsafe std.StringIterator* GetEnd(std.StringVector* t, std.StringIterator* @as) {
            *(int*)@as = *(int*)checked(unchecked((nint)t + 4));
            return @as;
        }

        /// <summary>
        /// Size is (last - first) / 32, done as a shift. Both pointers are read as signed ints and
        /// subtracted before the cast to uint.
        /// </summary>
        internal static unsafe uint Size(std.StringVector* t) {
            return (uint)(unchecked((*(int*)checked(unchecked((nint)t + 4)) - *(int*)t) >> 5));
        }

        /// <summary>
        /// Same layout as CompactStringList but with 100-byte device records, so the byte span is
        /// divided by 100: 300 bytes gives 3.
        /// </summary>
        internal static unsafe ushort Count(NativeRedundantDeviceList* t) {
            return (ushort)(checked(unchecked((*(int*)checked(unchecked((nint)t + 4 + 4)) - *(int*)checked(unchecked((nint)t + 4))) / 100)));
        }

        /// <summary>
        /// Returns first + position*100 with no bounds check.
        /// </summary>
        internal static unsafe OmneoRedundantUnicastDevice* Item(NativeRedundantDeviceList* t, ushort position) {
            return (OmneoRedundantUnicastDevice*)checked(unchecked((nint)position * 100) + *(int*)checked(unchecked((nint)t + 4)));
        }

        internal static unsafe std.UnicastDeviceVector* InitEmpty(std.UnicastDeviceVector* t) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            *(int*)checked(unchecked((nint)t + 8)) = 0;
            return t;
        }

        internal static unsafe void Destroy(std.UnicastDeviceVector* t) {
            Module1.Tidy(t);
        }

        internal static unsafe std.UnicastDeviceIterator* GetBegin(std.UnicastDeviceVector* t, std.UnicastDeviceIterator* @as) {
            *(int*)@as = *(int*)t;
            return @as;
        }

        internal static unsafe std.UnicastDeviceIterator* GetEnd(std.UnicastDeviceVector* t, std.UnicastDeviceIterator* @as) {
            *(int*)@as = *(int*)checked(unchecked((nint)t + 4));
            return @as;
        }

        /// <summary>
        /// Count of 100-byte records between first and last. The division is exact as long as every
        /// append moves last by exactly 100.
        /// </summary>
        internal static unsafe uint Size(std.UnicastDeviceVector* t) {
            return unchecked((uint)(checked(unchecked((*(int*)checked(unchecked((nint)t + 4)) - *(int*)t) / 100))));
        }

        /// <summary>
        /// Appends a copy of *_Val. If _Val points into this vector's own [first, last) range, its
        /// index is taken before any Reserve call and the source is found again from the current
        /// first afterwards. The copy then still reads the right element even if Reserve moves the
        /// storage.
        /// </summary>
        internal static unsafe void PushBack(std.UnicastDeviceVector* t, OmneoRedundantUnicastDevice* _Val) {
            OmneoRedundantUnicastDevice* ptr;
            OmneoRedundantUnicastDevice* ptr2 = (OmneoRedundantUnicastDevice*)(*(int*)checked(unchecked((nint)t + 4)));
            int num;
            // num is 1 only when first <= _Val < last, that is, when the value being appended is
            // one of this vector's own elements.
            if (!(_Val >= ptr2) && !((uint)(*(int*)t) > (nuint)_Val)) {
                num = 1;
            } else {
                num = 0;
            }
            OmneoRedundantUnicastDevice* ptr3;
            if ((byte)num != 0) {
                // Index of the aliased element. For first 0x2000 and _Val 0x20C8, the offset is
                // 0xC8 = 200 bytes, so the index is 2.
                nint num2 = unchecked((checked((nint)_Val - *(int*)t)) / 100);
                // When last equals the end of storage there is no free slot, so Reserve is asked
                // for room for one more element before anything is placed.
                if (ptr2 == *(OmneoRedundantUnicastDevice**)checked(unchecked((nint)t + 8))) {
                    Module1.Reserve(t, 1U);
                }
                // @new just returns the pointer read from offset 4 (last), so the new element is
                // built in the first free slot.
                ptr = (OmneoRedundantUnicastDevice*)Module1.@new(100U, *(void**)checked(unchecked((nint)t + 4)));
                ptr3 = ptr;
                try {
                    if (ptr != null) {
                        // Copies from first + index*100. first is read again after the possible
                        // Reserve instead of reusing the old _Val address.
                        Module1.CopyConstruct(ptr, (OmneoRedundantUnicastDevice*)checked(unchecked((nint)num2 * 100 + *(int*)t)));
                    }
                } catch {
                    // If the copy throws, the placement delete frees nothing and the exception is
                    // rethrown. last is not advanced, so the vector keeps its old size.
                    Module1.delete(ptr3, ptr);
                    throw;
                }
                *(int*)checked(unchecked((nint)t + 4)) = checked(unchecked(*(int*)checked(unchecked((nint)t + 4)) + 100));
                return;
            }
            // Here _Val lies outside the vector, so it stays valid across Reserve and is copied
            // from directly.
            if (ptr2 == *(OmneoRedundantUnicastDevice**)checked(unchecked((nint)t + 8))) {
                Module1.Reserve(t, 1U);
            }
            ptr = (OmneoRedundantUnicastDevice*)Module1.@new(100U, *(void**)checked(unchecked((nint)t + 4)));
            ptr3 = ptr;
            try {
                if (ptr != null) {
                    Module1.CopyConstruct(ptr, _Val);
                }
            } catch {
                Module1.delete(ptr3, ptr);
                throw;
            }
            *(int*)checked(unchecked((nint)t + 4)) = checked(unchecked(*(int*)checked(unchecked((nint)t + 4)) + 100));
        }

        /// <summary>
        /// Subdomain records are 68 bytes, so the count is the byte span divided by 68: 204 bytes
        /// gives 3.
        /// </summary>
        internal static unsafe ushort Count(NativeDnsSubdomainList* t) {
            return (ushort)(checked(unchecked((*(int*)checked(unchecked((nint)t + 4 + 4)) - *(int*)checked(unchecked((nint)t + 4))) / 68)));
        }

        internal static unsafe OmneoDnsSubdomain* Item(NativeDnsSubdomainList* t, ushort position) {
            return (OmneoDnsSubdomain*)checked(unchecked((nint)position * 68) + *(int*)checked(unchecked((nint)t + 4)));
        }

        internal static unsafe std.DnsSubdomainVector* InitEmpty(std.DnsSubdomainVector* t) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            *(int*)checked(unchecked((nint)t + 8)) = 0;
            return t;
        }

        internal static unsafe void Destroy(std.DnsSubdomainVector* t) {
            Module1.Tidy(t);
        }

        internal static unsafe std.DnsSubdomainIterator* GetBegin(std.DnsSubdomainVector* t, std.DnsSubdomainIterator* @as) {
            *(int*)@as = *(int*)t;
            return @as;
        }

        internal static unsafe std.DnsSubdomainIterator* GetEnd(std.DnsSubdomainVector* t, std.DnsSubdomainIterator* @as) {
            *(int*)@as = *(int*)checked(unchecked((nint)t + 4));
            return @as;
        }

        internal static unsafe uint Size(std.DnsSubdomainVector* t) {
            return unchecked((uint)(checked(unchecked((*(int*)checked(unchecked((nint)t + 4)) - *(int*)t) / 68))));
        }

        /// <summary>
        /// Same append procedure as the device vector with a 68-byte stride: the aliasing check,
        /// the index taken before Reserve, a placement copy at last, then last += 68.
        /// </summary>
        internal static unsafe void PushBack(std.DnsSubdomainVector* t, OmneoDnsSubdomain* _Val) {
            OmneoDnsSubdomain* ptr;
            OmneoDnsSubdomain* ptr2 = (OmneoDnsSubdomain*)(*(int*)checked(unchecked((nint)t + 4)));
            int num;
            if (!(_Val >= ptr2) && !((uint)(*(int*)t) > (nuint)_Val)) {
                num = 1;
            } else {
                num = 0;
            }
            OmneoDnsSubdomain* ptr3;
            if ((byte)num != 0) {
                // For first 0x3000 and _Val 0x3088, the offset is 0x88 = 136 bytes, so the index
                // is 2.
                nint num2 = unchecked((checked((nint)_Val - *(int*)t)) / 68);
                if (ptr2 == *(OmneoDnsSubdomain**)checked(unchecked((nint)t + 8))) {
                    Module1.Reserve(t, 1U);
                }
                ptr = (OmneoDnsSubdomain*)Module1.@new(68U, *(void**)checked(unchecked((nint)t + 4)));
                ptr3 = ptr;
                try {
                    if (ptr != null) {
                        Module1.CopyConstruct(ptr, (OmneoDnsSubdomain*)checked(unchecked((nint)num2 * 68 + *(int*)t)));
                    }
                } catch {
                    Module1.delete(ptr3, ptr);
                    throw;
                }
                *(int*)checked(unchecked((nint)t + 4)) = checked(unchecked(*(int*)checked(unchecked((nint)t + 4)) + 68));
                return;
            }
            if (ptr2 == *(OmneoDnsSubdomain**)checked(unchecked((nint)t + 8))) {
                Module1.Reserve(t, 1U);
            }
            ptr = (OmneoDnsSubdomain*)Module1.@new(68U, *(void**)checked(unchecked((nint)t + 4)));
            ptr3 = ptr;
            try {
                if (ptr != null) {
                    Module1.CopyConstruct(ptr, _Val);
                }
            } catch {
                Module1.delete(ptr3, ptr);
                throw;
            }
            *(int*)checked(unchecked((nint)t + 4)) = checked(unchecked(*(int*)checked(unchecked((nint)t + 4)) + 68));
        }

        /// <summary>
        /// An iterator is a single pointer, and Deref returns the element address it holds.
        /// </summary>
        internal static unsafe OcaString* Deref(std.StringIterator* t) {
            return *(OcaString**)t;
        }

        /// <summary>
        /// Steps to the next 32-byte string. Nothing checks the position against end.
        /// </summary>
        internal static unsafe std.StringIterator* Increment(std.StringIterator* t) {
            *(int*)t = *(int*)t + 32;
            return t;
        }

        /// <summary>
        /// Iterators compare by address only, and NotEquals is the negation of that comparison.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool NotEquals(std.StringIterator* t, std.StringIterator* _Right) {
            return (byte)((byte)((*(int*)t == *(int*)_Right) ? 1 : 0) == 0 ? 1 : 0) != 0;
        }

        internal static unsafe OmneoRedundantUnicastDevice* Deref(std.UnicastDeviceIterator* t) {
            return *(OmneoRedundantUnicastDevice**)t;
        }

        /// <summary>
        /// Steps 100 bytes to the next device record.
        /// </summary>
        internal static unsafe std.UnicastDeviceIterator* Increment(std.UnicastDeviceIterator* t) {
            *(int*)t = *(int*)t + 100;
            return t;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool NotEquals(std.UnicastDeviceIterator* t, std.UnicastDeviceIterator* _Right) {
            return (byte)((byte)((*(int*)t == *(int*)_Right) ? 1 : 0) == 0 ? 1 : 0) != 0;
        }

        internal static unsafe OmneoDnsSubdomain* Deref(std.DnsSubdomainIterator* t) {
            return *(OmneoDnsSubdomain**)t;
        }

        /// <summary>
        /// Steps 68 bytes to the next subdomain record.
        /// </summary>
        internal static unsafe std.DnsSubdomainIterator* Increment(std.DnsSubdomainIterator* t) {
            *(int*)t = *(int*)t + 68;
            return t;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool NotEquals(std.DnsSubdomainIterator* t, std.DnsSubdomainIterator* _Right) {
            return (byte)((byte)((*(int*)t == *(int*)_Right) ? 1 : 0) == 0 ? 1 : 0) != 0;
        }

        /// <summary>
        /// Address first + _Pos*32, computed without a range check, so callers must keep _Pos below
        /// Size.
        /// </summary>
        internal static unsafe OcaString* At(std.StringVector* t, uint _Pos) {
            return (OcaString*)(nint)unchecked((int)(_Pos * 32U) + *(int*)t);
        }

        /// <summary>
        /// Half-open test first &lt;= _Ptr &lt; last, so the last pointer itself counts as outside.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool IsInside(std.StringVector* t, OcaString* _Ptr) {
            return (byte)((!((nuint)_Ptr >= (uint)(*(int*)checked(unchecked((nint)t + 4)))) && !((uint)(*(int*)t) > (nuint)_Ptr)) ? 1 : 0) != 0;
        }

        /// <summary>
        /// Does nothing: no record of outstanding iterators is kept here to invalidate.
        /// </summary>
        internal static unsafe void OrphanRange(std.StringVector* t, OcaString* A_0, OcaString* A_1) {
        }

        internal static unsafe std.StringElementAllocator* InitAllocator(std.StringElementAllocator* t) {
            return t;
        }

        /// <summary>
        /// Storage starts with all three pointers at zero. The allocator argument is not read.
        /// </summary>
        internal static unsafe std.StringVectorStorage* InitStorage(std.StringVectorStorage* t, std.StringElementAllocator* A_0) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            *(int*)checked(unchecked((nint)t + 8)) = 0;
            return t;
        }

        internal static unsafe std.StringAllocator* GetStorageAllocator(std.StringVectorStorage* t, std.StringAllocator* @as) {
            return @as;
        }

        /// <summary>
        /// Address first + _Pos*100, with no range check.
        /// </summary>
        internal static unsafe OmneoRedundantUnicastDevice* At(std.UnicastDeviceVector* t, uint _Pos) {
            return (OmneoRedundantUnicastDevice*)(nint)unchecked((int)(_Pos * 100U) + *(int*)t);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool IsInside(std.UnicastDeviceVector* t, OmneoRedundantUnicastDevice* _Ptr) {
            return (byte)((!((nuint)_Ptr >= (uint)(*(int*)checked(unchecked((nint)t + 4)))) && !((uint)(*(int*)t) > (nuint)_Ptr)) ? 1 : 0) != 0;
        }

        internal static unsafe void OrphanRange(std.UnicastDeviceVector* t, OmneoRedundantUnicastDevice* A_0, OmneoRedundantUnicastDevice* A_1) {
        }

        internal static unsafe std.UnicastDeviceAllocator* InitAllocator(std.UnicastDeviceAllocator* t) {
            return t;
        }

        internal static unsafe std.UnicastDeviceVectorStorage* InitStorage(std.UnicastDeviceVectorStorage* t, std.UnicastDeviceAllocator* A_0) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            *(int*)checked(unchecked((nint)t + 8)) = 0;
            return t;
        }

        internal static unsafe std.UnicastDeviceIteratorAllocator* GetStorageAllocator(std.UnicastDeviceVectorStorage* t, std.UnicastDeviceIteratorAllocator* @as) {
            return @as;
        }

        /// <summary>
        /// Address first + _Pos*68, with no range check.
        /// </summary>
        internal static unsafe OmneoDnsSubdomain* At(std.DnsSubdomainVector* t, uint _Pos) {
            return (OmneoDnsSubdomain*)(nint)unchecked((int)(_Pos * 68U) + *(int*)t);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool IsInside(std.DnsSubdomainVector* t, OmneoDnsSubdomain* _Ptr) {
            return (byte)((!((nuint)_Ptr >= (uint)(*(int*)checked(unchecked((nint)t + 4)))) && !((uint)(*(int*)t) > (nuint)_Ptr)) ? 1 : 0) != 0;
        }

        internal static unsafe void OrphanRange(std.DnsSubdomainVector* t, OmneoDnsSubdomain* A_0, OmneoDnsSubdomain* A_1) {
        }

        internal static unsafe std.DnsSubdomainAllocator* InitAllocator(std.DnsSubdomainAllocator* t) {
            return t;
        }

        internal static unsafe std.DnsSubdomainVectorStorage* InitStorage(std.DnsSubdomainVectorStorage* t, std.DnsSubdomainAllocator* A_0) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            *(int*)checked(unchecked((nint)t + 8)) = 0;
            return t;
        }

        internal static unsafe std.DnsSubdomainIteratorAllocator* GetStorageAllocator(std.DnsSubdomainVectorStorage* t, std.DnsSubdomainIteratorAllocator* @as) {
            return @as;
        }

        /// <summary>
        /// Stores _Parg as the iterator's position. _Pvector is ignored, so the iterator keeps no
        /// link to its vector.
        /// </summary>
        internal static unsafe std.StringIterator* InitIterator(std.StringIterator* t, OcaString* _Parg, std._Container_base0* _Pvector) {
            *(OcaString**)t = _Parg;
            return t;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool Equals(std.StringIterator* t, std.StringIterator* _Right) {
            return (byte)((*(int*)t == *(int*)_Right) ? 1 : 0) != 0;
        }

        internal static unsafe std.UnicastDeviceIterator* InitIterator(std.UnicastDeviceIterator* t, OmneoRedundantUnicastDevice* _Parg, std._Container_base0* _Pvector) {
            *(OmneoRedundantUnicastDevice**)t = _Parg;
            return t;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool Equals(std.UnicastDeviceIterator* t, std.UnicastDeviceIterator* _Right) {
            return (byte)((*(int*)t == *(int*)_Right) ? 1 : 0) != 0;
        }

        internal static unsafe std.DnsSubdomainIterator* InitIterator(std.DnsSubdomainIterator* t, OmneoDnsSubdomain* _Parg, std._Container_base0* _Pvector) {
            *(OmneoDnsSubdomain**)t = _Parg;
            return t;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        internal static unsafe bool Equals(std.DnsSubdomainIterator* t, std.DnsSubdomainIterator* _Right) {
            return (byte)((*(int*)t == *(int*)_Right) ? 1 : 0) != 0;
        }

        /// <summary>
        /// Assignment for these allocator and helper types returns t without copying anything from
        /// A_0.
        /// </summary>
        [System.Runtime.CompilerServices.SpecialName]
        internal static unsafe std.NativeSlotAllocator* Assign(std.NativeSlotAllocator* t, std.NativeSlotAllocator* A_0) {
            return t;
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal static unsafe std.StatelessHelperC* Assign(std.StatelessHelperC* t, std.StatelessHelperC* A_0) {
            return t;
        }

        /// <summary>
        /// Free slots are (end - last) &gt;&gt; 5, so 64 spare bytes gives 2 strings.
        /// </summary>
        internal static unsafe uint UnusedCapacity(std.StringVector* t) {
            return (uint)(unchecked((*(int*)checked(unchecked((nint)t + 8)) - *(int*)checked(unchecked((nint)t + 4))) >> 5));
        }

        /// <summary>
        /// Element limit: 134217727 * 32 = 4294967264, the largest multiple of 32 that fits in 32
        /// bits. Count*32 therefore cannot overflow at or below this limit.
        /// </summary>
        internal static unsafe uint MaxSize(std.StringVector* t) {
            return unchecked((uint)(134217727L));
        }

        /// <summary>
        /// Chooses a new capacity: the current capacity plus half of it, or _Count if that is
        /// larger. Capacity 10 with _Count 11 gives 10 + 5 = 15. Capacity 0 with _Count 1 gives 1.
        /// </summary>
        internal static unsafe uint GrowTo(std.StringVector* t, uint _Count) {
            uint num = unchecked((uint)(checked(unchecked((*(int*)checked(unchecked((nint)t + 8)) - *(int*)t) >> 5))));
            uint num2 = num >> 1;
            uint num3;
            // If adding the half would pass the maximum size, the grown value becomes 0, so the
            // comparison below returns _Count exactly.
            if (134217727U - num2 < num) {
                num3 = 0U;
            } else {
                num3 = num2 + num;
            }
            uint num4 = num3;
            uint result;
            if (num3 >= _Count) {
                result = num4;
            } else {
                result = _Count;
            }
            return result;
        }

        internal static unsafe std.StringAllocator* InitAllocator(std.StringAllocator* t) {
            return t;
        }

        /// <summary>
        /// Frees the block with delete. _Count plays no part in that.
        /// </summary>
        internal static unsafe void Deallocate(std.StringAllocator* t, OcaString* _Ptr, uint _Count) {
            Module1.delete(_Ptr);
        }

        internal static unsafe std.StringVectorFields* InitFields(std.StringVectorFields* t) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            *(int*)checked(unchecked((nint)t + 8)) = 0;
            return t;
        }

        /// <summary>
        /// Free slots are (end - last) / 100.
        /// </summary>
        internal static unsafe uint UnusedCapacity(std.UnicastDeviceVector* t) {
            return (uint)(unchecked((*(int*)checked(unchecked((nint)t + 8)) - *(int*)checked(unchecked((nint)t + 4))) / 100));
        }

        /// <summary>
        /// 42949672 * 100 = 4294967200, so a request at the limit still fits in 32 bits once
        /// multiplied by the record size.
        /// </summary>
        internal static unsafe uint MaxSize(std.UnicastDeviceVector* t) {
            return unchecked((uint)(42949672L));
        }

        /// <summary>
        /// Same 1.5x growth rule as the string vector with the device limit. Capacity 4 and _Count
        /// 5 gives 4 + 2 = 6.
        /// </summary>
        internal static unsafe uint GrowTo(std.UnicastDeviceVector* t, uint _Count) {
            uint num = unchecked((uint)(checked(unchecked((*(int*)checked(unchecked((nint)t + 8)) - *(int*)t) / 100))));
            uint num2 = num >> 1;
            uint num3;
            if (42949672U - num2 < num) {
                num3 = 0U;
            } else {
                num3 = num2 + num;
            }
            uint num4 = num3;
            uint result;
            if (num3 >= _Count) {
                result = num4;
            } else {
                result = _Count;
            }
            return result;
        }

        internal static unsafe std.UnicastDeviceIteratorAllocator* InitAllocator(std.UnicastDeviceIteratorAllocator* t) {
            return t;
        }

        internal static unsafe void Deallocate(std.UnicastDeviceIteratorAllocator* t, OmneoRedundantUnicastDevice* _Ptr, uint _Count) {
            Module1.delete(_Ptr);
        }

        internal static unsafe std.UnicastDeviceVectorFields* InitFields(std.UnicastDeviceVectorFields* t) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            *(int*)checked(unchecked((nint)t + 8)) = 0;
            return t;
        }

        internal static unsafe uint UnusedCapacity(std.DnsSubdomainVector* t) {
            return (uint)(unchecked((*(int*)checked(unchecked((nint)t + 8)) - *(int*)checked(unchecked((nint)t + 4))) / 68));
        }

        /// <summary>
        /// 63161283 * 68 = 4294967244, the largest count whose byte size fits in 32 bits.
        /// </summary>
        internal static unsafe uint MaxSize(std.DnsSubdomainVector* t) {
            return unchecked((uint)(63161283L));
        }

        /// <summary>
        /// 1.5x growth with the subdomain limit. Capacity 1 grows to 1 + 0 = 1, so with _Count 2
        /// the result is 2.
        /// </summary>
        internal static unsafe uint GrowTo(std.DnsSubdomainVector* t, uint _Count) {
            uint num = unchecked((uint)(checked(unchecked((*(int*)checked(unchecked((nint)t + 8)) - *(int*)t) / 68))));
            uint num2 = num >> 1;
            uint num3;
            if (63161283U - num2 < num) {
                num3 = 0U;
            } else {
                num3 = num2 + num;
            }
            uint num4 = num3;
            uint result;
            if (num3 >= _Count) {
                result = num4;
            } else {
                result = _Count;
            }
            return result;
        }

        internal static unsafe std.DnsSubdomainIteratorAllocator* InitAllocator(std.DnsSubdomainIteratorAllocator* t) {
            return t;
        }

        internal static unsafe void Deallocate(std.DnsSubdomainIteratorAllocator* t, OmneoDnsSubdomain* _Ptr, uint _Count) {
            Module1.delete(_Ptr);
        }

        internal static unsafe std.DnsSubdomainVectorFields* InitFields(std.DnsSubdomainVectorFields* t) {
            *(int*)t = 0;
            *(int*)checked(unchecked((nint)t + 4)) = 0;
            *(int*)checked(unchecked((nint)t + 8)) = 0;
            return t;
        }

        /// <summary>
        /// Empty: no check is made that the two iterators belong to the same vector.
        /// </summary>
        internal static unsafe void CheckCompatible(std.StringIterator* t, std.StringIterator* A_0) {
        }

        internal static unsafe void CheckCompatible(std.UnicastDeviceIterator* t, std.UnicastDeviceIterator* A_0) {
        }

        internal static unsafe void CheckCompatible(std.DnsSubdomainIterator* t, std.DnsSubdomainIterator* A_0) {
        }

        /// <summary>
        /// Capacity is (end - first) / 32, counting used and free slots together.
        /// </summary>
        internal static unsafe uint Capacity(std.StringVector* t) {
            return (uint)(unchecked((*(int*)checked(unchecked((nint)t + 8)) - *(int*)t) >> 5));
        }

        /// <summary>
        /// Frees with delete. The element count is not used.
        /// </summary>
        internal static unsafe void Deallocate(std.StringElementAllocator* t, OcaString* _Ptr, uint __unnamed001) {
            Module1.delete(_Ptr);
        }

        internal static unsafe OcaString* Allocate(std.StringAllocator* t, uint _Count) {
            void* ptr = null;
            if (_Count > 0U) {
                if (134217727U < _Count) {
                    Module1.ThrowBadAlloc();
                    return (OcaString*)ptr;
                }
                ptr = Module1.@new(unchecked(checked(unchecked(_Count * 32U))));
                if (ptr == null) {
                    Module1.ThrowBadAlloc();
                    return (OcaString*)ptr;
                }
            }
            return (OcaString*)ptr;
        }

        internal static unsafe uint AllocatorMaxSize(std.StringAllocator* t) {
            return unchecked((uint)(134217727L));
        }

        /// <summary>
        /// Capacity in 100-byte records: (end - first) / 100.
        /// </summary>
        internal static unsafe uint Capacity(std.UnicastDeviceVector* t) {
            return (uint)(unchecked((*(int*)checked(unchecked((nint)t + 8)) - *(int*)t) / 100));
        }

        internal static unsafe void Deallocate(std.UnicastDeviceAllocator* t, OmneoRedundantUnicastDevice* _Ptr, uint __unnamed001) {
            Module1.delete(_Ptr);
        }

        /// <summary>
        /// Device allocation: 0 gives null, and more than 42949672 records goes to ThrowBadAlloc.
        /// Otherwise it requests Count*100 bytes, so 2 records request 200.
        /// </summary>
        internal static unsafe OmneoRedundantUnicastDevice* Allocate(std.UnicastDeviceIteratorAllocator* t, uint _Count) {
            void* ptr = null;
            if (_Count > 0U) {
                if (42949672U < _Count) {
                    Module1.ThrowBadAlloc();
                    return (OmneoRedundantUnicastDevice*)ptr;
                }
                ptr = Module1.@new(unchecked(checked(unchecked(_Count * 100U))));
                if (ptr == null) {
                    Module1.ThrowBadAlloc();
                    return (OmneoRedundantUnicastDevice*)ptr;
                }
            }
            return (OmneoRedundantUnicastDevice*)ptr;
        }

        internal static unsafe uint AllocatorMaxSize(std.UnicastDeviceIteratorAllocator* t) {
            return unchecked((uint)(42949672L));
        }

        /// <summary>
        /// Capacity in 68-byte records: (end - first) / 68.
        /// </summary>
        internal static unsafe uint Capacity(std.DnsSubdomainVector* t) {
            return (uint)(unchecked((*(int*)checked(unchecked((nint)t + 8)) - *(int*)t) / 68));
        }

        internal static unsafe void Deallocate(std.DnsSubdomainAllocator* t, OmneoDnsSubdomain* _Ptr, uint __unnamed001) {
            Module1.delete(_Ptr);
        }

        /// <summary>
        /// Subdomain allocation requests Count*68 bytes, so 3 records request 204. Zero returns
        /// null, and counts over 63161283 go to ThrowBadAlloc.
        /// </summary>
        internal static unsafe OmneoDnsSubdomain* Allocate(std.DnsSubdomainIteratorAllocator* t, uint _Count) {
            void* ptr = null;
            if (_Count > 0U) {
                if (63161283U < _Count) {
                    Module1.ThrowBadAlloc();
                    return (OmneoDnsSubdomain*)ptr;
                }
                ptr = Module1.@new(unchecked(checked(unchecked(_Count * 68U))));
                if (ptr == null) {
                    Module1.ThrowBadAlloc();
                    return (OmneoDnsSubdomain*)ptr;
                }
            }
            return (OmneoDnsSubdomain*)ptr;
        }

        internal static unsafe uint AllocatorMaxSize(std.DnsSubdomainIteratorAllocator* t) {
            return unchecked((uint)(63161283L));
        }

        /// <summary>
        /// Same zero, limit and null checks as the StringAllocator version, with a 32-byte element.
        /// </summary>
        internal static unsafe OcaString* Allocate(std.StringElementAllocator* t, uint _Count) {
            void* ptr = null;
            if (_Count > 0U) {
                if (134217727U < _Count) {
                    Module1.ThrowBadAlloc();
                    return (OcaString*)ptr;
                }
                ptr = Module1.@new(unchecked(checked(unchecked(_Count * 32U))));
                if (ptr == null) {
                    Module1.ThrowBadAlloc();
                    return (OcaString*)ptr;
                }
            }
            return (OcaString*)ptr;
        }

        internal static unsafe uint TraitsMaxSize(std.StringElementAllocator* _Al) {
            return unchecked((uint)(134217727L));
        }

        /// <summary>
        /// Same checks as the other device allocator, with a 100-byte element.
        /// </summary>
        internal static unsafe OmneoRedundantUnicastDevice* Allocate(std.UnicastDeviceAllocator* t, uint _Count) {
            void* ptr = null;
            if (_Count > 0U) {
                if (42949672U < _Count) {
                    Module1.ThrowBadAlloc();
                    return (OmneoRedundantUnicastDevice*)ptr;
                }
                ptr = Module1.@new(unchecked(checked(unchecked(_Count * 100U))));
                if (ptr == null) {
                    Module1.ThrowBadAlloc();
                    return (OmneoRedundantUnicastDevice*)ptr;
                }
            }
            return (OmneoRedundantUnicastDevice*)ptr;
        }

        internal static unsafe uint TraitsMaxSize(std.UnicastDeviceAllocator* _Al) {
            return unchecked((uint)(42949672L));
        }

        /// <summary>
        /// Same checks as the other subdomain allocator, with a 68-byte element.
        /// </summary>
        internal static unsafe OmneoDnsSubdomain* Allocate(std.DnsSubdomainAllocator* t, uint _Count) {
            void* ptr = null;
            if (_Count > 0U) {
                if (63161283U < _Count) {
                    Module1.ThrowBadAlloc();
                    return (OmneoDnsSubdomain*)ptr;
                }
                ptr = Module1.@new(unchecked(checked(unchecked(_Count * 68U))));
                if (ptr == null) {
                    Module1.ThrowBadAlloc();
                    return (OmneoDnsSubdomain*)ptr;
                }
            }
            return (OmneoDnsSubdomain*)ptr;
        }

        internal static unsafe uint TraitsMaxSize(std.DnsSubdomainAllocator* _Al) {
            return unchecked((uint)(63161283L));
        }

        internal static unsafe uint AllocatorMaxSize(std.StringElementAllocator* t) {
            return unchecked((uint)(134217727L));
        }

        internal static unsafe uint AllocatorMaxSize(std.UnicastDeviceAllocator* t) {
            return unchecked((uint)(42949672L));
        }

        internal static unsafe uint AllocatorMaxSize(std.DnsSubdomainAllocator* t) {
            return unchecked((uint)(63161283L));
        }

        /// <summary>
        /// Forward returns its argument unchanged, passing the pointer straight on.
        /// </summary>
        internal static unsafe OcaString* Forward(OcaString* _Val) {
            return _Val;
        }

        internal static unsafe OmneoRedundantUnicastDevice* Forward(OmneoRedundantUnicastDevice* _Val) {
            return _Val;
        }

        /// <summary>
        /// Copy-constructs *_V0 at _Ptr when _Ptr is not null. If the copy throws, the placement
        /// delete releases nothing and the exception is rethrown, so the storage stays with the
        /// caller.
        /// </summary>
        internal static unsafe void Construct(std.UnicastDeviceIteratorAllocator* t, OmneoRedundantUnicastDevice* _Ptr, OmneoRedundantUnicastDevice* _V0) {
            OmneoRedundantUnicastDevice* ptr = _Ptr;
            try {
                if (_Ptr != null) {
                    Module1.CopyConstruct(_Ptr, _V0);
                }
            } catch {
                Module1.delete(ptr, _Ptr);
                throw;
            }
        }

        /// <summary>
        /// Same steps as Construct: a placement copy, and a rethrow on failure.
        /// </summary>
        internal static unsafe void ConstructCopy(std.UnicastDeviceIteratorAllocator* t, OmneoRedundantUnicastDevice* _Ptr, OmneoRedundantUnicastDevice* _V0) {
            OmneoRedundantUnicastDevice* ptr = _Ptr;
            try {
                if (_Ptr != null) {
                    Module1.CopyConstruct(_Ptr, _V0);
                }
            } catch {
                Module1.delete(ptr, _Ptr);
                throw;
            }
        }

        internal static unsafe OmneoDnsSubdomain* Forward(OmneoDnsSubdomain* _Val) {
            return _Val;
        }

        /// <summary>
        /// Same placement copy for 68-byte subdomain records, with the same rethrow on failure.
        /// </summary>
        internal static unsafe void Construct(std.DnsSubdomainIteratorAllocator* t, OmneoDnsSubdomain* _Ptr, OmneoDnsSubdomain* _V0) {
            OmneoDnsSubdomain* ptr = _Ptr;
            try {
                if (_Ptr != null) {
                    Module1.CopyConstruct(_Ptr, _V0);
                }
            } catch {
                Module1.delete(ptr, _Ptr);
                throw;
            }
        }

        internal static unsafe void ConstructCopy(std.DnsSubdomainIteratorAllocator* t, OmneoDnsSubdomain* _Ptr, OmneoDnsSubdomain* _V0) {
            OmneoDnsSubdomain* ptr = _Ptr;
            try {
                if (_Ptr != null) {
                    Module1.CopyConstruct(_Ptr, _V0);
                }
            } catch {
                Module1.delete(ptr, _Ptr);
                throw;
            }
        }

        /// <summary>
        /// Allocates by element count: zero gives null, and an over-limit count or a null result
        /// goes to ThrowBadAlloc. The second argument only selects the element type.
        /// </summary>
        internal static unsafe OcaString* AllocateCount(uint _Count, OcaString* __unnamed001) {
            void* ptr = null;
            if (_Count > 0U) {
                if (134217727U < _Count) {
                    Module1.ThrowBadAlloc();
                    return (OcaString*)ptr;
                }
                ptr = Module1.@new(unchecked(checked(unchecked(_Count * 32U))));
                if (ptr == null) {
                    Module1.ThrowBadAlloc();
                    return (OcaString*)ptr;
                }
            }
            return (OcaString*)ptr;
        }

        /// <summary>
        /// Device variant: Count*100 bytes, with a limit of 42949672 records.
        /// </summary>
        internal static unsafe OmneoRedundantUnicastDevice* AllocateCount(uint _Count, OmneoRedundantUnicastDevice* __unnamed001) {
            void* ptr = null;
            if (_Count > 0U) {
                if (42949672U < _Count) {
                    Module1.ThrowBadAlloc();
                    return (OmneoRedundantUnicastDevice*)ptr;
                }
                ptr = Module1.@new(unchecked(checked(unchecked(_Count * 100U))));
                if (ptr == null) {
                    Module1.ThrowBadAlloc();
                    return (OmneoRedundantUnicastDevice*)ptr;
                }
            }
            return (OmneoRedundantUnicastDevice*)ptr;
        }
}
