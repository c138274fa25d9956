#Region "Imports"

Imports System.IO

#End Region

''' <summary>
''' All members are Shared and keep no state between calls. Failures are reported through
''' AppLogger.Logger rather than thrown, except in CombineRelativePath and on null input.
''' </summary>
Friend NotInheritable Class PathUtil

  ''' <summary>
  ''' Определяне на типа на съдържанието по разширение на файл.
  ''' </summary>
  Public Shared Function GetMimeType(extension As String) As String
    ' Every branch, the Else included, assigns mimeType, so this initial String.Empty is never
    ' what is returned.
    Dim mimeType As String = String.Empty

    ' The extension is lowered once, so any casing of the same extension lands in the same branch.
    ' Keys are compared against the lowered text, so a key holding upper-case letters could never
    ' match. A null extension throws NullReferenceException here.
    Dim ext As String = extension.ToLower()

    ' The chain is tried top to bottom and the first equal key wins, so a key repeated further
    ' down would never be reached. The comparison is on the whole string with no trimming, so
    ' surrounding spaces send an extension to the default. Several branches share one resource ID
    ' and so return the same content type.
    If ext = StringResources.DecodeString(1342483746) Then
      ' The chain holds 465 mapped branches, counting the first If. Each condition decodes its own
      ' key on every call, and nothing here caches the decoded keys. An extension that matches
      ' late, or matches nothing, therefore pays for one decode and one comparison per branch
      ' before its result is known. The method neither adds nor strips a leading dot, so callers
      ' must pass the extension in the same form the keys use.
      mimeType = StringResources.DecodeString(1342483757)
    ElseIf ext = StringResources.DecodeString(1342483718) Then
      mimeType = StringResources.DecodeString(1342483954)
    ElseIf ext = StringResources.DecodeString(1342483943) Then
      ' The result ID here is the same one the Else default returns. When this key matches, the
      ' caller gets exactly the value an unknown extension would get. The only difference is that
      ' no error is logged.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342483919) Then
      mimeType = StringResources.DecodeString(1342483898)
    ElseIf ext = StringResources.DecodeString(1342483869) Then
      mimeType = StringResources.DecodeString(1342483848)
    ElseIf ext = StringResources.DecodeString(1342484075) Then
      mimeType = StringResources.DecodeString(1342484054)
    ElseIf ext = StringResources.DecodeString(1342484025) Then
      mimeType = StringResources.DecodeString(1342484004)
    ElseIf ext = StringResources.DecodeString(1342483991) Then
      ' The result ID 1342483971 is reused by several branches further down. Editing the string
      ' behind that ID changes the result for every one of those extensions at once. To change
      ' only one extension, point its branch at a different ID.
      mimeType = StringResources.DecodeString(1342483971)
    ElseIf ext = StringResources.DecodeString(1342484211) Then
      mimeType = StringResources.DecodeString(1342484222)
    ElseIf ext = StringResources.DecodeString(1342484180) Then
      mimeType = StringResources.DecodeString(1342484190)
    ElseIf ext = StringResources.DecodeString(1342484155) Then
      ' This result ID is shared with the next two branches, so three consecutive keys map to one
      ' value. Reordering or splitting them needs all three assignments checked together.
      mimeType = StringResources.DecodeString(1342484134)
    ElseIf ext = StringResources.DecodeString(1342484119) Then
      ' The ID is the same as the previous branch's. Only the key differs, so both extensions
      ' return an identical string.
      mimeType = StringResources.DecodeString(1342484134)
    ElseIf ext = StringResources.DecodeString(1342484099) Then
      ' This is the third consecutive key returning 1342484134. A change to that resource reaches
      ' all three extensions.
      mimeType = StringResources.DecodeString(1342484134)
    ElseIf ext = StringResources.DecodeString(1342484111) Then
      mimeType = StringResources.DecodeString(1342484346)
    ElseIf ext = StringResources.DecodeString(1342484306) Then
      mimeType = StringResources.DecodeString(1342484317)
    ElseIf ext = StringResources.DecodeString(1342484282) Then
      mimeType = StringResources.DecodeString(1342484261)
    ElseIf ext = StringResources.DecodeString(1342484232) Then
      mimeType = StringResources.DecodeString(1342484467)
    ElseIf ext = StringResources.DecodeString(1342484431) Then
      mimeType = StringResources.DecodeString(1342484410)
    ElseIf ext = StringResources.DecodeString(1342484369) Then
      ' This is another branch whose result equals the default from the Else. A match here cannot
      ' be told apart from an unknown extension by the returned value.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342484380) Then
      mimeType = StringResources.DecodeString(1342484359)
    ElseIf ext = StringResources.DecodeString(1342480509) Then
      mimeType = StringResources.DecodeString(1342480488)
    ElseIf ext = StringResources.DecodeString(1342480473) Then
      mimeType = StringResources.DecodeString(1342480452)
    ElseIf ext = StringResources.DecodeString(1342480441) Then
      mimeType = StringResources.DecodeString(1342480420)
    ElseIf ext = StringResources.DecodeString(1342480405) Then
      mimeType = StringResources.DecodeString(1342480384)
    ElseIf ext = StringResources.DecodeString(1342480399) Then
      mimeType = StringResources.DecodeString(1342480634)
    ElseIf ext = StringResources.DecodeString(1342480599) Then
      mimeType = StringResources.DecodeString(1342480577)
    ElseIf ext = StringResources.DecodeString(1342480563) Then
      mimeType = StringResources.DecodeString(1342480574)
    ElseIf ext = StringResources.DecodeString(1342480558) Then
      mimeType = StringResources.DecodeString(1342480537)
    ElseIf ext = StringResources.DecodeString(1342480527) Then
      mimeType = StringResources.DecodeString(1342480764)
    ElseIf ext = StringResources.DecodeString(1342480726) Then
      ' This branch also returns the default's resource. The match is visible to the caller only
      ' in that nothing is logged.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342480705) Then
      mimeType = StringResources.DecodeString(1342480715)
    ElseIf ext = StringResources.DecodeString(1342480699) Then
      mimeType = StringResources.DecodeString(1342480715)
    ElseIf ext = StringResources.DecodeString(1342480678) Then
      mimeType = StringResources.DecodeString(1342480657)
    ElseIf ext = StringResources.DecodeString(1342480648) Then
      mimeType = StringResources.DecodeString(1342480657)
    ElseIf ext = StringResources.DecodeString(1342480884) Then
      mimeType = StringResources.DecodeString(1342480895)
    ElseIf ext = StringResources.DecodeString(1342480857) Then
      mimeType = StringResources.DecodeString(1342480836)
    ElseIf ext = StringResources.DecodeString(1342480828) Then
      mimeType = StringResources.DecodeString(1342480806)
    ElseIf ext = StringResources.DecodeString(1342480799) Then
      mimeType = StringResources.DecodeString(1342480895)
    ElseIf ext = StringResources.DecodeString(1342480778) Then
      ' The result ID 1342481011 first appears here and recurs in many later branches. It is one
      ' shared resource, so any edit to its text changes the outcome for all of those keys, not
      ' just this one.
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342480996) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342481007) Then
      mimeType = StringResources.DecodeString(1342480986)
    ElseIf ext = StringResources.DecodeString(1342480958) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342480936) Then
      mimeType = StringResources.DecodeString(1342480916)
    ElseIf ext = StringResources.DecodeString(1342481136) Then
      mimeType = StringResources.DecodeString(1342481147)
    ElseIf ext = StringResources.DecodeString(1342481109) Then
      mimeType = StringResources.DecodeString(1342481088)
    ElseIf ext = StringResources.DecodeString(1342481078) Then
      mimeType = StringResources.DecodeString(1342481057)
    ElseIf ext = StringResources.DecodeString(1342481053) Then
      mimeType = StringResources.DecodeString(1342481032)
    ElseIf ext = StringResources.DecodeString(1342481249) Then
      mimeType = StringResources.DecodeString(1342481032)
    ElseIf ext = StringResources.DecodeString(1342481261) Then
      mimeType = StringResources.DecodeString(1342481242)
    ElseIf ext = StringResources.DecodeString(1342481211) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342481190) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342481170) Then
      mimeType = StringResources.DecodeString(1342481182)
    ElseIf ext = StringResources.DecodeString(1342481399) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342481378) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342481389) Then
      mimeType = StringResources.DecodeString(1342481368)
    ElseIf ext = StringResources.DecodeString(1342481331) Then
      mimeType = StringResources.DecodeString(1342481057)
    ElseIf ext = StringResources.DecodeString(1342481342) Then
      mimeType = StringResources.DecodeString(1342481321)
    ElseIf ext = StringResources.DecodeString(1342481281) Then
      mimeType = StringResources.DecodeString(1342481292)
    ElseIf ext = StringResources.DecodeString(1342481531) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342481510) Then
      mimeType = StringResources.DecodeString(1342481489)
    ElseIf ext = StringResources.DecodeString(1342481486) Then
      mimeType = StringResources.DecodeString(1342481467)
    ElseIf ext = StringResources.DecodeString(1342481429) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342481408) Then
      mimeType = StringResources.DecodeString(1342481419)
    ElseIf ext = StringResources.DecodeString(1342481644) Then
      mimeType = StringResources.DecodeString(1342481623)
    ElseIf ext = StringResources.DecodeString(1342481608) Then
      mimeType = StringResources.DecodeString(1342481489)
    ElseIf ext = StringResources.DecodeString(1342481587) Then
      mimeType = StringResources.DecodeString(1342481597)
    ElseIf ext = StringResources.DecodeString(1342561890) Then
      mimeType = StringResources.DecodeString(1342481580)
    ElseIf ext = StringResources.DecodeString(1342481541) Then
      mimeType = StringResources.DecodeString(1342481580)
    ElseIf ext = StringResources.DecodeString(1342561885) Then
      mimeType = StringResources.DecodeString(1342481776)
    ElseIf ext = StringResources.DecodeString(1342481726) Then
      mimeType = StringResources.DecodeString(1342481706)
    ElseIf ext = StringResources.DecodeString(1342561849) Then
      mimeType = StringResources.DecodeString(1342481880)
    ElseIf ext = StringResources.DecodeString(1342481839) Then
      mimeType = StringResources.DecodeString(1342481819)
    ElseIf ext = StringResources.DecodeString(1342482002) Then
      mimeType = StringResources.DecodeString(1342482012)
    ElseIf ext = StringResources.DecodeString(1342481979) Then
      mimeType = StringResources.DecodeString(1342481958)
    ElseIf ext = StringResources.DecodeString(1342481921) Then
      ' The result is the same resource as the unknown-extension default.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342481933) Then
      mimeType = StringResources.DecodeString(1342481623)
    ElseIf ext = StringResources.DecodeString(1342482167) Then
      mimeType = StringResources.DecodeString(1342482146)
    ElseIf ext = StringResources.DecodeString(1342482138) Then
      mimeType = StringResources.DecodeString(1342482117)
    ElseIf ext = StringResources.DecodeString(1342482105) Then
      mimeType = StringResources.DecodeString(1342482084)
    ElseIf ext = StringResources.DecodeString(1342482072) Then
      mimeType = StringResources.DecodeString(1342482084)
    ElseIf ext = StringResources.DecodeString(1342482051) Then
      mimeType = StringResources.DecodeString(1342482061)
    ElseIf ext = StringResources.DecodeString(1342482279) Then
      mimeType = StringResources.DecodeString(1342482258)
    ElseIf ext = StringResources.DecodeString(1342552941) Then
      mimeType = StringResources.DecodeString(1342482229)
    ElseIf ext = StringResources.DecodeString(1342482218) Then
      mimeType = StringResources.DecodeString(1342482197)
    ElseIf ext = StringResources.DecodeString(1342482191) Then
      mimeType = StringResources.DecodeString(1342484190)
    ElseIf ext = StringResources.DecodeString(1342482426) Then
      mimeType = StringResources.DecodeString(1342482404)
    ElseIf ext = StringResources.DecodeString(1342482369) Then
      mimeType = StringResources.DecodeString(1342482380)
    ElseIf ext = StringResources.DecodeString(1342482336) Then
      mimeType = StringResources.DecodeString(1342482347)
    ElseIf ext = StringResources.DecodeString(1342482307) Then
      ' The default's resource is returned here too. A caller testing for "unknown" by comparing
      ' with the default would wrongly treat this extension as unmapped.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342482318) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342486647) Then
      mimeType = StringResources.DecodeString(1342486626)
    ElseIf ext = StringResources.DecodeString(1342486615) Then
      mimeType = StringResources.DecodeString(1342486626)
    ElseIf ext = StringResources.DecodeString(1342486594) Then
      mimeType = StringResources.DecodeString(1342486605)
    ElseIf ext = StringResources.DecodeString(1342486567) Then
      mimeType = StringResources.DecodeString(1342486546)
    ElseIf ext = StringResources.DecodeString(1342486781) Then
      mimeType = StringResources.DecodeString(1342486760)
    ElseIf ext = StringResources.DecodeString(1342486744) Then
      mimeType = StringResources.DecodeString(1342486723)
    ElseIf ext = StringResources.DecodeString(1342486711) Then
      mimeType = StringResources.DecodeString(1342486690)
    ElseIf ext = StringResources.DecodeString(1342486686) Then
      mimeType = StringResources.DecodeString(1342486665)
    ElseIf ext = StringResources.DecodeString(1342486888) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342486867) Then
      mimeType = StringResources.DecodeString(1342486878)
    ElseIf ext = StringResources.DecodeString(1342486838) Then
      mimeType = StringResources.DecodeString(1342486817)
    ElseIf ext = StringResources.DecodeString(1342486814) Then
      mimeType = StringResources.DecodeString(1342486794)
    ElseIf ext = StringResources.DecodeString(1342487035) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342487012) Then
      mimeType = StringResources.DecodeString(1342487022)
    ElseIf ext = StringResources.DecodeString(1342486976) Then
      mimeType = StringResources.DecodeString(1342486987)
    ElseIf ext = StringResources.DecodeString(1342486971) Then
      mimeType = StringResources.DecodeString(1342486949)
    ElseIf ext = StringResources.DecodeString(1342486917) Then
      mimeType = StringResources.DecodeString(1342487152)
    ElseIf ext = StringResources.DecodeString(1342487138) Then
      mimeType = StringResources.DecodeString(1342487152)
    ElseIf ext = StringResources.DecodeString(1342487149) Then
      mimeType = StringResources.DecodeString(1342487128)
    ElseIf ext = StringResources.DecodeString(1342487088) Then
      mimeType = StringResources.DecodeString(1342487099)
    ElseIf ext = StringResources.DecodeString(1342487059) Then
      mimeType = StringResources.DecodeString(1342487071)
    ElseIf ext = StringResources.DecodeString(1342487288) Then
      mimeType = StringResources.DecodeString(1342487266)
    ElseIf ext = StringResources.DecodeString(1342487226) Then
      mimeType = StringResources.DecodeString(1342487233)
    ElseIf ext = StringResources.DecodeString(1342487197) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342487413) Then
      mimeType = StringResources.DecodeString(1342487392)
    ElseIf ext = StringResources.DecodeString(1342487384) Then
      mimeType = StringResources.DecodeString(1342487364)
    ElseIf ext = StringResources.DecodeString(1342487329) Then
      mimeType = StringResources.DecodeString(1342487340)
    ElseIf ext = StringResources.DecodeString(1342487306) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342487540) Then
      mimeType = StringResources.DecodeString(1342487551)
    ElseIf ext = StringResources.DecodeString(1342487507) Then
      mimeType = StringResources.DecodeString(1342487518)
    ElseIf ext = StringResources.DecodeString(1342487440) Then
      mimeType = StringResources.DecodeString(1342487340)
    ElseIf ext = StringResources.DecodeString(1342487451) Then
      mimeType = StringResources.DecodeString(1342487340)
    ElseIf ext = StringResources.DecodeString(1342487431) Then
      mimeType = StringResources.DecodeString(1342487666)
    ElseIf ext = StringResources.DecodeString(1342487775) Then
      mimeType = StringResources.DecodeString(1342487754)
    ElseIf ext = StringResources.DecodeString(1342487712) Then
      mimeType = StringResources.DecodeString(1342487723)
    ElseIf ext = StringResources.DecodeString(1342478250) Then
      ' This and the next two branches, plus one shortly after, all return 1342483971. This is the
      ' same ID an early branch already used.
      mimeType = StringResources.DecodeString(1342483971)
    ElseIf ext = StringResources.DecodeString(1342562016) Then
      mimeType = StringResources.DecodeString(1342483971)
    ElseIf ext = StringResources.DecodeString(1342487682) Then
      mimeType = StringResources.DecodeString(1342483971)
    ElseIf ext = StringResources.DecodeString(1342487695) Then
      mimeType = StringResources.DecodeString(1342487930)
    ElseIf ext = StringResources.DecodeString(1342487889) Then
      ' This is yet another key sharing 1342483971. The chain reuses result IDs freely, so
      ' counting distinct IDs undercounts the mapped extensions.
      mimeType = StringResources.DecodeString(1342483971)
    ElseIf ext = StringResources.DecodeString(1342487900) Then
      mimeType = StringResources.DecodeString(1342487879)
    ElseIf ext = StringResources.DecodeString(1342487845) Then
      mimeType = StringResources.DecodeString(1342487824)
    ElseIf ext = StringResources.DecodeString(1342487811) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342487822) Then
      mimeType = StringResources.DecodeString(1342488057)
    ElseIf ext = StringResources.DecodeString(1342488041) Then
      mimeType = StringResources.DecodeString(1342488057)
    ElseIf ext = StringResources.DecodeString(1342488021) Then
      mimeType = StringResources.DecodeString(1342488001)
    ElseIf ext = StringResources.DecodeString(1342487977) Then
      mimeType = StringResources.DecodeString(1342488001)
    ElseIf ext = StringResources.DecodeString(1342487956) Then
      mimeType = StringResources.DecodeString(1342487967)
    ElseIf ext = StringResources.DecodeString(1342488183) Then
      mimeType = StringResources.DecodeString(1342488163)
    ElseIf ext = StringResources.DecodeString(1342488130) Then
      mimeType = StringResources.DecodeString(1342488141)
    ElseIf ext = StringResources.DecodeString(1342488099) Then
      mimeType = StringResources.DecodeString(1342488110)
    ElseIf ext = StringResources.DecodeString(1342488307) Then
      mimeType = StringResources.DecodeString(1342488317)
    ElseIf ext = StringResources.DecodeString(1342488277) Then
      mimeType = StringResources.DecodeString(1342488256)
    ElseIf ext = StringResources.DecodeString(1342488246) Then
      mimeType = StringResources.DecodeString(1342488224)
    ElseIf ext = StringResources.DecodeString(1342488239) Then
      mimeType = StringResources.DecodeString(1342488217)
    ElseIf ext = StringResources.DecodeString(1342488438) Then
      mimeType = StringResources.DecodeString(1342488417)
    ElseIf ext = StringResources.DecodeString(1342488406) Then
      mimeType = StringResources.DecodeString(1342488385)
    ElseIf ext = StringResources.DecodeString(1342488352) Then
      mimeType = StringResources.DecodeString(1342488363)
    ElseIf ext = StringResources.DecodeString(1342488349) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342488545) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342488557) Then
      mimeType = StringResources.DecodeString(1342488536)
    ElseIf ext = StringResources.DecodeString(1342488506) Then
      mimeType = StringResources.DecodeString(1342488486)
    ElseIf ext = StringResources.DecodeString(1342488471) Then
      mimeType = StringResources.DecodeString(1342488486)
    ElseIf ext = StringResources.DecodeString(1342488456) Then
      ' This is one of five consecutive keys, running from the one two branches up to the one two
      ' branches down, that all return 1342488486.
      mimeType = StringResources.DecodeString(1342488486)
    ElseIf ext = StringResources.DecodeString(1342484595) Then
      mimeType = StringResources.DecodeString(1342488486)
    ElseIf ext = StringResources.DecodeString(1342550869) Then
      ' This is the last of the run of keys returning 1342488486. The next branch switches to a
      ' different result.
      mimeType = StringResources.DecodeString(1342488486)
    ElseIf ext = StringResources.DecodeString(1342484607) Then
      mimeType = StringResources.DecodeString(1342484586)
    ElseIf ext = StringResources.DecodeString(1342484572) Then
      mimeType = StringResources.DecodeString(1342484550)
    ElseIf ext = StringResources.DecodeString(1342484517) Then
      mimeType = StringResources.DecodeString(1342484496)
    ElseIf ext = StringResources.DecodeString(1342484486) Then
      mimeType = StringResources.DecodeString(1342484721)
    ElseIf ext = StringResources.DecodeString(1342484696) Then
      mimeType = StringResources.DecodeString(1342484675)
    ElseIf ext = StringResources.DecodeString(1342484627) Then
      mimeType = StringResources.DecodeString(1342484637)
    ElseIf ext = StringResources.DecodeString(1342484841) Then
      mimeType = StringResources.DecodeString(1342484820)
    ElseIf ext = StringResources.DecodeString(1342484812) Then
      mimeType = StringResources.DecodeString(1342484793)
    ElseIf ext = StringResources.DecodeString(1342484755) Then
      mimeType = StringResources.DecodeString(1342484766)
    ElseIf ext = StringResources.DecodeString(1342484972) Then
      ' The result is identical to the Else default.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342484951) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342484931) Then
      mimeType = StringResources.DecodeString(1342484637)
    ElseIf ext = StringResources.DecodeString(1342519486) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342484942) Then
      mimeType = StringResources.DecodeString(1342484921)
    ElseIf ext = StringResources.DecodeString(1342484882) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342484893) Then
      mimeType = StringResources.DecodeString(1342484872)
    ElseIf ext = StringResources.DecodeString(1342485116) Then
      mimeType = StringResources.DecodeString(1342484793)
    ElseIf ext = StringResources.DecodeString(1342485095) Then
      mimeType = StringResources.DecodeString(1342485074)
    ElseIf ext = StringResources.DecodeString(1342485066) Then
      mimeType = StringResources.DecodeString(1342485045)
    ElseIf ext = StringResources.DecodeString(1342485037) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342485014) Then
      mimeType = StringResources.DecodeString(1342484993)
    ElseIf ext = StringResources.DecodeString(1342485234) Then
      mimeType = StringResources.DecodeString(1342485245)
    ElseIf ext = StringResources.DecodeString(1342485230) Then
      mimeType = StringResources.DecodeString(1342484993)
    ElseIf ext = StringResources.DecodeString(1342485209) Then
      mimeType = StringResources.DecodeString(1342485188)
    ElseIf ext = StringResources.DecodeString(1342485178) Then
      mimeType = StringResources.DecodeString(1342485157)
    ElseIf ext = StringResources.DecodeString(1342485123) Then
      mimeType = StringResources.DecodeString(1342485134)
    ElseIf ext = StringResources.DecodeString(1342485354) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342485333) Then
      mimeType = StringResources.DecodeString(1342485312)
    ElseIf ext = StringResources.DecodeString(1342485306) Then
      mimeType = StringResources.DecodeString(1342485285)
    ElseIf ext = StringResources.DecodeString(1342485263) Then
      mimeType = StringResources.DecodeString(1342485498)
    ElseIf ext = StringResources.DecodeString(1342485462) Then
      mimeType = StringResources.DecodeString(1342485441)
    ElseIf ext = StringResources.DecodeString(1342485409) Then
      mimeType = StringResources.DecodeString(1342485420)
    ElseIf ext = StringResources.DecodeString(1342485380) Then
      mimeType = StringResources.DecodeString(1342485390)
    ElseIf ext = StringResources.DecodeString(1342485611) Then
      mimeType = StringResources.DecodeString(1342482229)
    ElseIf ext = StringResources.DecodeString(1342485590) Then
      mimeType = StringResources.DecodeString(1342482229)
    ElseIf ext = StringResources.DecodeString(1342485571) Then
      mimeType = StringResources.DecodeString(1342484721)
    ElseIf ext = StringResources.DecodeString(1342485582) Then
      mimeType = StringResources.DecodeString(1342484721)
    ElseIf ext = StringResources.DecodeString(1342485562) Then
      mimeType = StringResources.DecodeString(1342485541)
    ElseIf ext = StringResources.DecodeString(1342485533) Then
      mimeType = StringResources.DecodeString(1342485513)
    ElseIf ext = StringResources.DecodeString(1342485752) Then
      mimeType = StringResources.DecodeString(1342485731)
    ElseIf ext = StringResources.DecodeString(1342485684) Then
      mimeType = StringResources.DecodeString(1342485664)
    ElseIf ext = StringResources.DecodeString(1342485658) Then
      mimeType = StringResources.DecodeString(1342485636)
    ElseIf ext = StringResources.DecodeString(1342485885) Then
      mimeType = StringResources.DecodeString(1342485636)
    ElseIf ext = StringResources.DecodeString(1342485864) Then
      mimeType = StringResources.DecodeString(1342485843)
    ElseIf ext = StringResources.DecodeString(1342485827) Then
      mimeType = StringResources.DecodeString(1342485839)
    ElseIf ext = StringResources.DecodeString(1342485797) Then
      mimeType = StringResources.DecodeString(1342485839)
    ElseIf ext = StringResources.DecodeString(1342485776) Then
      mimeType = StringResources.DecodeString(1342485789)
    ElseIf ext = StringResources.DecodeString(1342486005) Then
      mimeType = StringResources.DecodeString(1342484993)
    ElseIf ext = StringResources.DecodeString(1342485984) Then
      mimeType = StringResources.DecodeString(1342485995)
    ElseIf ext = StringResources.DecodeString(1342485981) Then
      mimeType = StringResources.DecodeString(1342485245)
    ElseIf ext = StringResources.DecodeString(1342485960) Then
      mimeType = StringResources.DecodeString(1342485939)
    ElseIf ext = StringResources.DecodeString(1342485935) Then
      mimeType = StringResources.DecodeString(1342484993)
    ElseIf ext = StringResources.DecodeString(1342485914) Then
      mimeType = StringResources.DecodeString(1342484993)
    ElseIf ext = StringResources.DecodeString(1342485894) Then
      mimeType = StringResources.DecodeString(1342484993)
    ElseIf ext = StringResources.DecodeString(1342486129) Then
      mimeType = StringResources.DecodeString(1342485245)
    ElseIf ext = StringResources.DecodeString(1342486141) Then
      mimeType = StringResources.DecodeString(1342486120)
    ElseIf ext = StringResources.DecodeString(1342486089) Then
      mimeType = StringResources.DecodeString(1342485939)
    ElseIf ext = StringResources.DecodeString(1342486068) Then
      mimeType = StringResources.DecodeString(1342485939)
    ElseIf ext = StringResources.DecodeString(1342486079) Then
      mimeType = StringResources.DecodeString(1342485939)
    ElseIf ext = StringResources.DecodeString(1342486058) Then
      mimeType = StringResources.DecodeString(1342486037)
    ElseIf ext = StringResources.DecodeString(1342486028) Then
      mimeType = StringResources.DecodeString(1342486262)
    ElseIf ext = StringResources.DecodeString(1342552920) Then
      mimeType = StringResources.DecodeString(1342486227)
    ElseIf ext = StringResources.DecodeString(1342486223) Then
      mimeType = StringResources.DecodeString(1342485789)
    ElseIf ext = StringResources.DecodeString(1342486201) Then
      mimeType = StringResources.DecodeString(1342486794)
    ElseIf ext = StringResources.DecodeString(1342486179) Then
      mimeType = StringResources.DecodeString(1342486190)
    ElseIf ext = StringResources.DecodeString(1342486393) Then
      mimeType = StringResources.DecodeString(1342486372)
    ElseIf ext = StringResources.DecodeString(1342486359) Then
      mimeType = StringResources.DecodeString(1342486372)
    ElseIf ext = StringResources.DecodeString(1342486341) Then
      mimeType = StringResources.DecodeString(1342486351)
    ElseIf ext = StringResources.DecodeString(1342486314) Then
      mimeType = StringResources.DecodeString(1342486293)
    ElseIf ext = StringResources.DecodeString(1342486503) Then
      mimeType = StringResources.DecodeString(1342486482)
    ElseIf ext = StringResources.DecodeString(1342486469) Then
      mimeType = StringResources.DecodeString(1342486482)
    ElseIf ext = StringResources.DecodeString(1342486449) Then
      mimeType = StringResources.DecodeString(1342486460)
    ElseIf ext = StringResources.DecodeString(1342486429) Then
      mimeType = StringResources.DecodeString(1342486408)
    ElseIf ext = StringResources.DecodeString(1342490727) Then
      mimeType = StringResources.DecodeString(1342490706)
    ElseIf ext = StringResources.DecodeString(1342490702) Then
      ' This branch maps its key to the default's resource, so a match and a miss return the same
      ' string.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342490679) Then
      mimeType = StringResources.DecodeString(1342490658)
    ElseIf ext = StringResources.DecodeString(1342490648) Then
      mimeType = StringResources.DecodeString(1342490627)
    ElseIf ext = StringResources.DecodeString(1342490875) Then
      mimeType = StringResources.DecodeString(1342490855)
    ElseIf ext = StringResources.DecodeString(1342490824) Then
      mimeType = StringResources.DecodeString(1342490804)
    ElseIf ext = StringResources.DecodeString(1342490773) Then
      mimeType = StringResources.DecodeString(1342490782)
    ElseIf ext = StringResources.DecodeString(1342490994) Then
      mimeType = StringResources.DecodeString(1342491005)
    ElseIf ext = StringResources.DecodeString(1342490929) Then
      mimeType = StringResources.DecodeString(1342490940)
    ElseIf ext = StringResources.DecodeString(1342491121) Then
      mimeType = StringResources.DecodeString(1342491132)
    ElseIf ext = StringResources.DecodeString(1342491072) Then
      mimeType = StringResources.DecodeString(1342491083)
    ElseIf ext = StringResources.DecodeString(1342491015) Then
      mimeType = StringResources.DecodeString(1342491083)
    ElseIf ext = StringResources.DecodeString(1342491250) Then
      mimeType = StringResources.DecodeString(1342491261)
    ElseIf ext = StringResources.DecodeString(1342491203) Then
      mimeType = StringResources.DecodeString(1342491214)
    ElseIf ext = StringResources.DecodeString(1342491152) Then
      mimeType = StringResources.DecodeString(1342491164)
    ElseIf ext = StringResources.DecodeString(1342491382) Then
      mimeType = StringResources.DecodeString(1342491361)
    ElseIf ext = StringResources.DecodeString(1342491347) Then
      mimeType = StringResources.DecodeString(1342491358)
    ElseIf ext = StringResources.DecodeString(1342491324) Then
      mimeType = StringResources.DecodeString(1342491303)
    ElseIf ext = StringResources.DecodeString(1342491516) Then
      mimeType = StringResources.DecodeString(1342491495)
    ElseIf ext = StringResources.DecodeString(1342491482) Then
      mimeType = StringResources.DecodeString(1342491461)
    ElseIf ext = StringResources.DecodeString(1342491447) Then
      mimeType = StringResources.DecodeString(1342491426)
    ElseIf ext = StringResources.DecodeString(1342552227) Then
      mimeType = StringResources.DecodeString(1342491415)
    ElseIf ext = StringResources.DecodeString(1342491405) Then
      mimeType = StringResources.DecodeString(1342491642)
    ElseIf ext = StringResources.DecodeString(1342491603) Then
      mimeType = StringResources.DecodeString(1342491614)
    ElseIf ext = StringResources.DecodeString(1342491581) Then
      mimeType = StringResources.DecodeString(1342491560)
    ElseIf ext = StringResources.DecodeString(1342491545) Then
      mimeType = StringResources.DecodeString(1342491560)
    ElseIf ext = StringResources.DecodeString(1342491525) Then
      mimeType = StringResources.DecodeString(1342491760)
    ElseIf ext = StringResources.DecodeString(1342491738) Then
      mimeType = StringResources.DecodeString(1342491717)
    ElseIf ext = StringResources.DecodeString(1342491686) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342491664) Then
      mimeType = StringResources.DecodeString(1342491675)
    ElseIf ext = StringResources.DecodeString(1342491899) Then
      mimeType = StringResources.DecodeString(1342491877)
    ElseIf ext = StringResources.DecodeString(1342491845) Then
      mimeType = StringResources.DecodeString(1342491824)
    ElseIf ext = StringResources.DecodeString(1342491822) Then
      mimeType = StringResources.DecodeString(1342491824)
    ElseIf ext = StringResources.DecodeString(1342552521) Then
      mimeType = StringResources.DecodeString(1342491801)
    ElseIf ext = StringResources.DecodeString(1342491785) Then
      mimeType = StringResources.DecodeString(1342492020)
    ElseIf ext = StringResources.DecodeString(1342491986) Then
      mimeType = StringResources.DecodeString(1342491997)
    ElseIf ext = StringResources.DecodeString(1342491937) Then
      mimeType = StringResources.DecodeString(1342491948)
    ElseIf ext = StringResources.DecodeString(1342491934) Then
      mimeType = StringResources.DecodeString(1342491997)
    ElseIf ext = StringResources.DecodeString(1342491913) Then
      mimeType = StringResources.DecodeString(1342492148)
    ElseIf ext = StringResources.DecodeString(1342492114) Then
      mimeType = StringResources.DecodeString(1342491997)
    ElseIf ext = StringResources.DecodeString(1342478259) Then
      mimeType = StringResources.DecodeString(1342491997)
    ElseIf ext = StringResources.DecodeString(1342478270) Then
      mimeType = StringResources.DecodeString(1342492125)
    ElseIf ext = StringResources.DecodeString(1342492045) Then
      mimeType = StringResources.DecodeString(1342492281)
    ElseIf ext = StringResources.DecodeString(1342492197) Then
      mimeType = StringResources.DecodeString(1342492177)
    ElseIf ext = StringResources.DecodeString(1342492382) Then
      mimeType = StringResources.DecodeString(1342492362)
    ElseIf ext = StringResources.DecodeString(1342492292) Then
      mimeType = StringResources.DecodeString(1342492528)
    ElseIf ext = StringResources.DecodeString(1342492465) Then
      mimeType = StringResources.DecodeString(1342492528)
    ElseIf ext = StringResources.DecodeString(1342492477) Then
      mimeType = StringResources.DecodeString(1342492457)
    ElseIf ext = StringResources.DecodeString(1342492647) Then
      mimeType = StringResources.DecodeString(1342492626)
    ElseIf ext = StringResources.DecodeString(1342492593) Then
      mimeType = StringResources.DecodeString(1342492604)
    ElseIf ext = StringResources.DecodeString(1342492570) Then
      mimeType = StringResources.DecodeString(1342491164)
    ElseIf ext = StringResources.DecodeString(1342492549) Then
      mimeType = StringResources.DecodeString(1342484190)
    ElseIf ext = StringResources.DecodeString(1342492559) Then
      ' The default's resource is returned again here. Only the absence of an error log entry
      ' marks this as a known key.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342488698) Then
      mimeType = StringResources.DecodeString(1342488677)
    ElseIf ext = StringResources.DecodeString(1342488664) Then
      mimeType = StringResources.DecodeString(1342491997)
    ElseIf ext = StringResources.DecodeString(1342488643) Then
      mimeType = StringResources.DecodeString(1342488653)
    ElseIf ext = StringResources.DecodeString(1342488616) Then
      mimeType = StringResources.DecodeString(1342488595)
    ElseIf ext = StringResources.DecodeString(1342488823) Then
      mimeType = StringResources.DecodeString(1342488802)
    ElseIf ext = StringResources.DecodeString(1342488792) Then
      mimeType = StringResources.DecodeString(1342483954)
    ElseIf ext = StringResources.DecodeString(1342488771) Then
      mimeType = StringResources.DecodeString(1342483954)
    ElseIf ext = StringResources.DecodeString(1342488783) Then
      mimeType = StringResources.DecodeString(1342488762)
    ElseIf ext = StringResources.DecodeString(1342488722) Then
      mimeType = StringResources.DecodeString(1342485839)
    ElseIf ext = StringResources.DecodeString(1342488732) Then
      mimeType = StringResources.DecodeString(1342488711)
    ElseIf ext = StringResources.DecodeString(1342488953) Then
      mimeType = StringResources.DecodeString(1342488762)
    ElseIf ext = StringResources.DecodeString(1342488932) Then
      mimeType = StringResources.DecodeString(1342488762)
    ElseIf ext = StringResources.DecodeString(1342488912) Then
      mimeType = StringResources.DecodeString(1342488922)
    ElseIf ext = StringResources.DecodeString(1342488885) Then
      mimeType = StringResources.DecodeString(1342488922)
    ElseIf ext = StringResources.DecodeString(1342488864) Then
      mimeType = StringResources.DecodeString(1342488875)
    ElseIf ext = StringResources.DecodeString(1342489057) Then
      mimeType = StringResources.DecodeString(1342488842)
    ElseIf ext = StringResources.DecodeString(1342489069) Then
      mimeType = StringResources.DecodeString(1342489049)
    ElseIf ext = StringResources.DecodeString(1342489010) Then
      mimeType = StringResources.DecodeString(1342489020)
    ElseIf ext = StringResources.DecodeString(1342488985) Then
      mimeType = StringResources.DecodeString(1342488964)
    ElseIf ext = StringResources.DecodeString(1342489206) Then
      mimeType = StringResources.DecodeString(1342489184)
    ElseIf ext = StringResources.DecodeString(1342489155) Then
      mimeType = StringResources.DecodeString(1342489166)
    ElseIf ext = StringResources.DecodeString(1342489150) Then
      mimeType = StringResources.DecodeString(1342488922)
    ElseIf ext = StringResources.DecodeString(1342489129) Then
      mimeType = StringResources.DecodeString(1342488922)
    ElseIf ext = StringResources.DecodeString(1342489334) Then
      mimeType = StringResources.DecodeString(1342489313)
    ElseIf ext = StringResources.DecodeString(1342489290) Then
      mimeType = StringResources.DecodeString(1342489269)
    ElseIf ext = StringResources.DecodeString(1342489241) Then
      mimeType = StringResources.DecodeString(1342489221)
    ElseIf ext = StringResources.DecodeString(1342489471) Then
      mimeType = StringResources.DecodeString(1342489449)
    ElseIf ext = StringResources.DecodeString(1342489412) Then
      mimeType = StringResources.DecodeString(1342489108)
    ElseIf ext = StringResources.DecodeString(1342489423) Then
      mimeType = StringResources.DecodeString(1342489401)
    ElseIf ext = StringResources.DecodeString(1342552438) Then
      mimeType = StringResources.DecodeString(1342489352)
    ElseIf ext = StringResources.DecodeString(1342489598) Then
      mimeType = StringResources.DecodeString(1342489352)
    ElseIf ext = StringResources.DecodeString(1342489577) Then
      mimeType = StringResources.DecodeString(1342489555)
    ElseIf ext = StringResources.DecodeString(1342489520) Then
      mimeType = StringResources.DecodeString(1342480420)
    ElseIf ext = StringResources.DecodeString(1342489529) Then
      mimeType = StringResources.DecodeString(1342489508)
    ElseIf ext = StringResources.DecodeString(1342489492) Then
      ' This branch also returns the default's resource.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342489474) Then
      mimeType = StringResources.DecodeString(1342489485)
    ElseIf ext = StringResources.DecodeString(1342489703) Then
      mimeType = StringResources.DecodeString(1342489682)
    ElseIf ext = StringResources.DecodeString(1342489602) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342489614) Then
      mimeType = StringResources.DecodeString(1342489849)
    ElseIf ext = StringResources.DecodeString(1342489839) Then
      mimeType = StringResources.DecodeString(1342489818)
    ElseIf ext = StringResources.DecodeString(1342489780) Then
      mimeType = StringResources.DecodeString(1342489791)
    ElseIf ext = StringResources.DecodeString(1342489749) Then
      mimeType = StringResources.DecodeString(1342489728)
    ElseIf ext = StringResources.DecodeString(1342489974) Then
      mimeType = StringResources.DecodeString(1342489953)
    ElseIf ext = StringResources.DecodeString(1342489937) Then
      mimeType = StringResources.DecodeString(1342489953)
    ElseIf ext = StringResources.DecodeString(1342489949) Then
      mimeType = StringResources.DecodeString(1342489927)
    ElseIf ext = StringResources.DecodeString(1342489918) Then
      mimeType = StringResources.DecodeString(1342480836)
    ElseIf ext = StringResources.DecodeString(1342489859) Then
      mimeType = StringResources.DecodeString(1342483971)
    ElseIf ext = StringResources.DecodeString(1342490064) Then
      mimeType = StringResources.DecodeString(1342490075)
    ElseIf ext = StringResources.DecodeString(1342490062) Then
      mimeType = StringResources.DecodeString(1342490041)
    ElseIf ext = StringResources.DecodeString(1342490001) Then
      mimeType = StringResources.DecodeString(1342490012)
    ElseIf ext = StringResources.DecodeString(1342490229) Then
      ' This and the two branches after it, together with the one before, all return 1342490012.
      ' Four adjacent keys share one value.
      mimeType = StringResources.DecodeString(1342490012)
    ElseIf ext = StringResources.DecodeString(1342490208) Then
      mimeType = StringResources.DecodeString(1342490012)
    ElseIf ext = StringResources.DecodeString(1342490219) Then
      mimeType = StringResources.DecodeString(1342490012)
    ElseIf ext = StringResources.DecodeString(1342490198) Then
      mimeType = StringResources.DecodeString(1342490176)
    ElseIf ext = StringResources.DecodeString(1342490172) Then
      mimeType = StringResources.DecodeString(1342490151)
    ElseIf ext = StringResources.DecodeString(1342490142) Then
      mimeType = StringResources.DecodeString(1342490151)
    ElseIf ext = StringResources.DecodeString(1342490122) Then
      mimeType = StringResources.DecodeString(1342480577)
    ElseIf ext = StringResources.DecodeString(1342490345) Then
      mimeType = StringResources.DecodeString(1342490324)
    ElseIf ext = StringResources.DecodeString(1342490317) Then
      mimeType = StringResources.DecodeString(1342490296)
    ElseIf ext = StringResources.DecodeString(1342490483) Then
      mimeType = StringResources.DecodeString(1342490494)
    ElseIf ext = StringResources.DecodeString(1342490461) Then
      mimeType = StringResources.DecodeString(1342490440)
    ElseIf ext = StringResources.DecodeString(1342490403) Then
      mimeType = StringResources.DecodeString(1342490440)
    ElseIf ext = StringResources.DecodeString(1342490385) Then
      mimeType = StringResources.DecodeString(1342490396)
    ElseIf ext = StringResources.DecodeString(1342490620) Then
      mimeType = StringResources.DecodeString(1342490096)
    ElseIf ext = StringResources.DecodeString(1342490599) Then
      mimeType = StringResources.DecodeString(1342490578)
    ElseIf ext = StringResources.DecodeString(1342490547) Then
      mimeType = StringResources.DecodeString(1342490558)
    ElseIf ext = StringResources.DecodeString(1342490501) Then
      mimeType = StringResources.DecodeString(1342494833)
    ElseIf ext = StringResources.DecodeString(1342494824) Then
      mimeType = StringResources.DecodeString(1342494803)
    ElseIf ext = StringResources.DecodeString(1342494772) Then
      mimeType = StringResources.DecodeString(1342494833)
    ElseIf ext = StringResources.DecodeString(1342494783) Then
      mimeType = StringResources.DecodeString(1342494766)
    ElseIf ext = StringResources.DecodeString(1342494730) Then
      mimeType = StringResources.DecodeString(1342494968)
    ElseIf ext = StringResources.DecodeString(1342494931) Then
      mimeType = StringResources.DecodeString(1342482084)
    ElseIf ext = StringResources.DecodeString(1342494942) Then
      mimeType = StringResources.DecodeString(1342494921)
    ElseIf ext = StringResources.DecodeString(1342494883) Then
      mimeType = StringResources.DecodeString(1342494894)
    ElseIf ext = StringResources.DecodeString(1342495090) Then
      mimeType = StringResources.DecodeString(1342489221)
    ElseIf ext = StringResources.DecodeString(1342495099) Then
      mimeType = StringResources.DecodeString(1342490271)
    ElseIf ext = StringResources.DecodeString(1342495079) Then
      mimeType = StringResources.DecodeString(1342495058)
    ElseIf ext = StringResources.DecodeString(1342495050) Then
      mimeType = StringResources.DecodeString(1342495029)
    ElseIf ext = StringResources.DecodeString(1342494992) Then
      mimeType = StringResources.DecodeString(1342495003)
    ElseIf ext = StringResources.DecodeString(1342495219) Then
      mimeType = StringResources.DecodeString(1342495231)
    ElseIf ext = StringResources.DecodeString(1342495192) Then
      mimeType = StringResources.DecodeString(1342495171)
    ElseIf ext = StringResources.DecodeString(1342495163) Then
      mimeType = StringResources.DecodeString(1342495143)
    ElseIf ext = StringResources.DecodeString(1342495107) Then
      mimeType = StringResources.DecodeString(1342495143)
    ElseIf ext = StringResources.DecodeString(1342495346) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342495358) Then
      mimeType = StringResources.DecodeString(1342487266)
    ElseIf ext = StringResources.DecodeString(1342552395) Then
      mimeType = StringResources.DecodeString(1342556206)
    ElseIf ext = StringResources.DecodeString(1342495337) Then
      mimeType = StringResources.DecodeString(1342556206)
    ElseIf ext = StringResources.DecodeString(1342495317) Then
      mimeType = StringResources.DecodeString(1342489221)
    ElseIf ext = StringResources.DecodeString(1342495327) Then
      mimeType = StringResources.DecodeString(1342495306)
    ElseIf ext = StringResources.DecodeString(1342495264) Then
      mimeType = StringResources.DecodeString(1342495275)
    ElseIf ext = StringResources.DecodeString(1342495232) Then
      mimeType = StringResources.DecodeString(1342495243)
    ElseIf ext = StringResources.DecodeString(1342495467) Then
      mimeType = StringResources.DecodeString(1342486723)
    ElseIf ext = StringResources.DecodeString(1342561797) Then
      mimeType = StringResources.DecodeString(1342481011)
    ElseIf ext = StringResources.DecodeString(1342495449) Then
      mimeType = StringResources.DecodeString(1342495428)
    ElseIf ext = StringResources.DecodeString(1342495413) Then
      mimeType = StringResources.DecodeString(1342495392)
    ElseIf ext = StringResources.DecodeString(1342495380) Then
      mimeType = StringResources.DecodeString(1342495392)
    ElseIf ext = StringResources.DecodeString(1342495360) Then
      mimeType = StringResources.DecodeString(1342495371)
    ElseIf ext = StringResources.DecodeString(1342495588) Then
      mimeType = StringResources.DecodeString(1342495392)
    ElseIf ext = StringResources.DecodeString(1342495599) Then
      mimeType = StringResources.DecodeString(1342495392)
    ElseIf ext = StringResources.DecodeString(1342495579) Then
      mimeType = StringResources.DecodeString(1342495560)
    ElseIf ext = StringResources.DecodeString(1342495522) Then
      ' This is another branch whose value equals the unknown-extension default.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342495532) Then
      mimeType = StringResources.DecodeString(1342495511)
    ElseIf ext = StringResources.DecodeString(1342495501) Then
      mimeType = StringResources.DecodeString(1342495736)
    ElseIf ext = StringResources.DecodeString(1342495699) Then
      mimeType = StringResources.DecodeString(1342495710)
    ElseIf ext = StringResources.DecodeString(1342495669) Then
      mimeType = StringResources.DecodeString(1342495648)
    ElseIf ext = StringResources.DecodeString(1342495638) Then
      mimeType = StringResources.DecodeString(1342495617)
    ElseIf ext = StringResources.DecodeString(1342495857) Then
      mimeType = StringResources.DecodeString(1342495868)
    ElseIf ext = StringResources.DecodeString(1342495832) Then
      mimeType = StringResources.DecodeString(1342495811)
    ElseIf ext = StringResources.DecodeString(1342495785) Then
      mimeType = StringResources.DecodeString(1342495811)
    ElseIf ext = StringResources.DecodeString(1342495765) Then
      mimeType = StringResources.DecodeString(1342495744)
    ElseIf ext = StringResources.DecodeString(1342495974) Then
      mimeType = StringResources.DecodeString(1342495953)
    ElseIf ext = StringResources.DecodeString(1342495927) Then
      mimeType = StringResources.DecodeString(1342495906)
    ElseIf ext = StringResources.DecodeString(1342495890) Then
      mimeType = StringResources.DecodeString(1342495901)
    ElseIf ext = StringResources.DecodeString(1342496112) Then
      mimeType = StringResources.DecodeString(1342496123)
    ElseIf ext = StringResources.DecodeString(1342496111) Then
      mimeType = StringResources.DecodeString(1342496090)
    ElseIf ext = StringResources.DecodeString(1342496054) Then
      mimeType = StringResources.DecodeString(1342496033)
    ElseIf ext = StringResources.DecodeString(1342496022) Then
      mimeType = StringResources.DecodeString(1342496090)
    ElseIf ext = StringResources.DecodeString(1342496001) Then
      mimeType = StringResources.DecodeString(1342496013)
    ElseIf ext = StringResources.DecodeString(1342496254) Then
      mimeType = StringResources.DecodeString(1342496233)
    ElseIf ext = StringResources.DecodeString(1342496221) Then
      mimeType = StringResources.DecodeString(1342496200)
    ElseIf ext = StringResources.DecodeString(1342496164) Then
      mimeType = StringResources.DecodeString(1342496200)
    ElseIf ext = StringResources.DecodeString(1342496175) Then
      mimeType = StringResources.DecodeString(1342496200)
    ElseIf ext = StringResources.DecodeString(1342496154) Then
      mimeType = StringResources.DecodeString(1342496133)
    ElseIf ext = StringResources.DecodeString(1342496358) Then
      mimeType = StringResources.DecodeString(1342496337)
    ElseIf ext = StringResources.DecodeString(1342496306) Then
      mimeType = StringResources.DecodeString(1342481580)
    ElseIf ext = StringResources.DecodeString(1342496317) Then
      mimeType = StringResources.DecodeString(1342496296)
    ElseIf ext = StringResources.DecodeString(1342496280) Then
      mimeType = StringResources.DecodeString(1342496259)
    ElseIf ext = StringResources.DecodeString(1342496508) Then
      mimeType = StringResources.DecodeString(1342496488)
    ElseIf ext = StringResources.DecodeString(1342496449) Then
      mimeType = StringResources.DecodeString(1342496460)
    ElseIf ext = StringResources.DecodeString(1342496423) Then
      mimeType = StringResources.DecodeString(1342481580)
    ElseIf ext = StringResources.DecodeString(1342496402) Then
      mimeType = StringResources.DecodeString(1342496413)
    ElseIf ext = StringResources.DecodeString(1342496629) Then
      mimeType = StringResources.DecodeString(1342496608)
    ElseIf ext = StringResources.DecodeString(1342496599) Then
      mimeType = StringResources.DecodeString(1342496578)
    ElseIf ext = StringResources.DecodeString(1342496569) Then
      mimeType = StringResources.DecodeString(1342496549)
    ElseIf ext = StringResources.DecodeString(1342496516) Then
      mimeType = StringResources.DecodeString(1342496752)
    ElseIf ext = StringResources.DecodeString(1342496749) Then
      mimeType = StringResources.DecodeString(1342496730)
    ElseIf ext = StringResources.DecodeString(1342496703) Then
      mimeType = StringResources.DecodeString(1342481580)
    ElseIf ext = StringResources.DecodeString(1342496683) Then
      mimeType = StringResources.DecodeString(1342496661)
    ElseIf ext = StringResources.DecodeString(1342492787) Then
      ' This continues a run in which four adjacent keys all return 1342496661.
      mimeType = StringResources.DecodeString(1342496661)
    ElseIf ext = StringResources.DecodeString(1342492798) Then
      mimeType = StringResources.DecodeString(1342496661)
    ElseIf ext = StringResources.DecodeString(1342492777) Then
      mimeType = StringResources.DecodeString(1342496661)
    ElseIf ext = StringResources.DecodeString(1342492756) Then
      mimeType = StringResources.DecodeString(1342492767)
    ElseIf ext = StringResources.DecodeString(1342492729) Then
      mimeType = StringResources.DecodeString(1342492708)
    ElseIf ext = StringResources.DecodeString(1342492702) Then
      mimeType = StringResources.DecodeString(1342496013)
    ElseIf ext = StringResources.DecodeString(1342492681) Then
      mimeType = StringResources.DecodeString(1342496013)
    ElseIf ext = StringResources.DecodeString(1342492916) Then
      mimeType = StringResources.DecodeString(1342492927)
    ElseIf ext = StringResources.DecodeString(1342492883) Then
      mimeType = StringResources.DecodeString(1342490396)
    ElseIf ext = StringResources.DecodeString(1342492895) Then
      mimeType = StringResources.DecodeString(1342492874)
    ElseIf ext = StringResources.DecodeString(1342492838) Then
      mimeType = StringResources.DecodeString(1342492817)
    ElseIf ext = StringResources.DecodeString(1342493033) Then
      mimeType = StringResources.DecodeString(1342493012)
    ElseIf ext = StringResources.DecodeString(1342493006) Then
      mimeType = StringResources.DecodeString(1342492985)
    ElseIf ext = StringResources.DecodeString(1342492971) Then
      mimeType = StringResources.DecodeString(1342492950)
    ElseIf ext = StringResources.DecodeString(1342492939) Then
      mimeType = StringResources.DecodeString(1342493173)
    ElseIf ext = StringResources.DecodeString(1342493141) Then
      mimeType = StringResources.DecodeString(1342493173)
    ElseIf ext = StringResources.DecodeString(1342493120) Then
      mimeType = StringResources.DecodeString(1342493131)
    ElseIf ext = StringResources.DecodeString(1342493098) Then
      mimeType = StringResources.DecodeString(1342493131)
    ElseIf ext = StringResources.DecodeString(1342493077) Then
      mimeType = StringResources.DecodeString(1342493056)
    ElseIf ext = StringResources.DecodeString(1342493304) Then
      ' The keys here and in the neighbouring branches share 1342493056. Another one far below
      ' returns the same ID.
      mimeType = StringResources.DecodeString(1342493056)
    ElseIf ext = StringResources.DecodeString(1342493283) Then
      mimeType = StringResources.DecodeString(1342493056)
    ElseIf ext = StringResources.DecodeString(1342493294) Then
      mimeType = StringResources.DecodeString(1342493131)
    ElseIf ext = StringResources.DecodeString(1342561743) Then
      mimeType = StringResources.DecodeString(1342493235)
    ElseIf ext = StringResources.DecodeString(1342493200) Then
      mimeType = StringResources.DecodeString(1342493131)
    ElseIf ext = StringResources.DecodeString(1342561706) Then
      mimeType = StringResources.DecodeString(1342493211)
    ElseIf ext = StringResources.DecodeString(1342493379) Then
      mimeType = StringResources.DecodeString(1342493391)
    ElseIf ext = StringResources.DecodeString(1342561670) Then
      mimeType = StringResources.DecodeString(1342493562)
    ElseIf ext = StringResources.DecodeString(1342493519) Then
      mimeType = StringResources.DecodeString(1342493499)
    ElseIf ext = StringResources.DecodeString(1342493683) Then
      mimeType = StringResources.DecodeString(1342493695)
    ElseIf ext = StringResources.DecodeString(1342493620) Then
      mimeType = StringResources.DecodeString(1342493600)
    ElseIf ext = StringResources.DecodeString(1342493820) Then
      mimeType = StringResources.DecodeString(1342493056)
    ElseIf ext = StringResources.DecodeString(1342493799) Then
      mimeType = StringResources.DecodeString(1342493131)
    ElseIf ext = StringResources.DecodeString(1342493778) Then
      mimeType = StringResources.DecodeString(1342493788)
    ElseIf ext = StringResources.DecodeString(1342493771) Then
      mimeType = StringResources.DecodeString(1342493750)
    ElseIf ext = StringResources.DecodeString(1342493733) Then
      mimeType = StringResources.DecodeString(1342493712)
    ElseIf ext = StringResources.DecodeString(1342493696) Then
      mimeType = StringResources.DecodeString(1342493708)
    ElseIf ext = StringResources.DecodeString(1342493932) Then
      mimeType = StringResources.DecodeString(1342493911)
    ElseIf ext = StringResources.DecodeString(1342493885) Then
      mimeType = StringResources.DecodeString(1342491801)
    ElseIf ext = StringResources.DecodeString(1342493866) Then
      mimeType = StringResources.DecodeString(1342493845)
    ElseIf ext = StringResources.DecodeString(1342493839) Then
      mimeType = StringResources.DecodeString(1342494074)
    ElseIf ext = StringResources.DecodeString(1342494022) Then
      mimeType = StringResources.DecodeString(1342491426)
    ElseIf ext = StringResources.DecodeString(1342494001) Then
      mimeType = StringResources.DecodeString(1342494010)
    ElseIf ext = StringResources.DecodeString(1342493975) Then
      mimeType = StringResources.DecodeString(1342493954)
    ElseIf ext = StringResources.DecodeString(1342494200) Then
      ' This is the last mapped key that returns the default's resource. After it comes only one
      ' more branch and the Else.
      mimeType = StringResources.DecodeString(1342483920)
    ElseIf ext = StringResources.DecodeString(1342494179) Then
      ' This is the final mapped branch. An extension that reaches past it has been compared
      ' against all 465 keys.
      mimeType = StringResources.DecodeString(1342494190)
    Else
      ' Unknown extensions are logged at error level with the caller's original casing, and every
      ' such call logs again. The default that follows is the same resource several mapped
      ' branches return. The result alone therefore cannot tell an unknown extension from those
      ' mapped to that value.
      AppLogger.Logger.LogMessage(TelvoTra.Utils.Log.LogLevels.llError, StringResources.DecodeString(1342494150), extension)
      ' This runs only after the log call, so the error entry is written before the default is
      ' chosen. The value is decoded from the same ID several mapped branches use.
      mimeType = StringResources.DecodeString(1342483920)
    End If

    ' Every path reaches here with mimeType taken from a DecodeString call. The method itself
    ' never returns the String.Empty set at the start.
    Return mimeType
  End Function

  ''' <summary>
  ''' The function strips leading separators and refuses a still-rooted path, then joins the rest
  ''' under parentPath. The check matters because Path.Combine returns the second argument alone
  ''' when that argument is rooted. Without the check, a rooted relativePath would silently discard
  ''' parentPath. A null relativePath throws NullReferenceException at the first StartsWith. A null
  ''' parentPath makes Path.Combine throw ArgumentNullException.
  ''' </summary>
  Public Shared Function CombineRelativePath(parentPath As String, relativePath As String) As String
    'Оправяме относителния път, ако е с водещо \
    While (relativePath.StartsWith(Path.DirectorySeparatorChar))
      ' Each pass drops one character, so any run of leading separators goes. For example,
      ' "\\server\share\f.txt" becomes "server\share\f.txt" and is then treated as relative. A
      ' relativePath made only of separators ends up empty. Only Path.DirectorySeparatorChar is
      ' stripped; a leading Path.AltDirectorySeparatorChar is left in place.
      relativePath = relativePath.Substring(1)
    End While

    ' After stripping, the forms still rooted are a drive form such as "C:\x" or "C:x" and a
    ' leading "/". These throw ArgumentException rather than silently replacing parentPath. An
    ' empty relativePath is not rooted, and the result is parentPath as it is.
    If Path.IsPathRooted(relativePath) Then
      ' The exception carries the stripped relativePath, not the caller's original string. Any
      ' leading separators removed above do not appear in the message.
      Throw New ArgumentException("Relative path expected, but actual has root" + relativePath)
    End If

    ' Path.Combine adds a separator only when parentPath does not already end with one. It does
    ' not resolve "." or ".." segments, so "..\x" under "C:\Out" stays as "C:\Out\..\x" and can
    ' point outside parentPath. With an empty parentPath the result is just relativePath.
    Dim resultPath As String = Path.Combine(parentPath, relativePath)

    ' The result is joined text only. Nothing checks that the folder or file exists.
    Return resultPath
  End Function

  ''' <summary>
  ''' Getting file name
  ''' </summary>
  ''' <param name="trimExtension">Trim from filename_n in named (cause Concat) whitespace symbols and some numbers</param>
  Public Shared Function GetUniqueFilePath(basePath As String, trimExtension As Boolean) As String
    ' The counter doubles as the suffix number. On the trimming pass, Integer.TryParse writes the
    ' parsed tail straight into it, and on failure it writes 0.
    Dim counter As Integer = 0

    ' Starting from basePath lets a free path, or a null one, come back untouched. File.Exists
    ' returns False for Nothing, so a null basePath skips the loop and Nothing is returned.
    Dim destinationFile As String = basePath
    ' A basePath that does not exist is returned unchanged whatever trimExtension says. Only
    ' File.Exists is checked, and it is false for a folder, so a path naming an existing folder is
    ' also returned as it is.
    If File.Exists(destinationFile) Then
      ' The folder part is taken once and reused for every candidate. Every numbered name
      ' therefore lands beside the original file.
      Dim fileParent As String = Path.GetDirectoryName(basePath)
      ' The extension keeps its leading dot, or is empty when the name has none. An existing
      ' "README" yields "README(1)" with nothing after the bracket.
      Dim fileE As String = Path.GetExtension(basePath)
      ' The parts are split once from basePath. Path.GetExtension takes only the last extension,
      ' so "C:\d\a.tar.gz" yields candidates like "C:\d\a.tar(1).gz".
      Dim fileN As String = Path.GetFileNameWithoutExtension(basePath)
      ' This flag limits the tail-parsing step to the first loop pass. Later passes only count
      ' upward from whatever value that pass left.
      Dim trimDone As Boolean = False

      ' Nothing is created or reserved here. The returned path was free only at the moment of the
      ' last check.
      While File.Exists(destinationFile)
        ' Only the first pass may trim, and that pass skips the increment, so the parsed number,
        ' or 0, is tried as it is. Every later pass, and every pass when trimExtension is False,
        ' adds one before the name is built. Without trimming, the first candidate is therefore
        ' "(1)".
        If trimExtension And Not trimDone Then
          ' The flag is set before the Try block, so even if the block throws, trimming is not
          ' attempted again and the next pass increments.
          trimDone = True
          ' An exception inside this block is swallowed. fileN and counter then keep whatever
          ' values they had, and the loop goes on to build a candidate from them.
          Try
            ' LastIndexOf gives -1 for a missing delimiter, so Math.Max returns -1 only when the
            ' name has neither "_" nor " ". Otherwise it returns the position of whichever
            ' delimiter comes last.
            Dim lastDelimetr As Integer = Math.Max(fileN.LastIndexOf("_"c), fileN.LastIndexOf(" "c))

            ' With trimExtension True, a name ending in "_N" or " N" loses that tail, and N
            ' becomes the counter. Whichever delimiter comes last is used. So "a_3.txt" gives
            ' "a(3).txt" first, then "a(4).txt", and "x_y 5.txt" gives "x_y(5).txt". If the tail
            ' does not parse, TryParse leaves counter at 0 and the name stays whole, so "a
            ' (2).txt" gives "a (2)(0).txt". A signed tail parses as well: "a_-2.txt" gives
            ' "a(-2).txt". A tail too long for Integer fails like any other unparsable tail.
            If lastDelimetr >= 0 AndAlso Integer.TryParse(fileN.Substring((lastDelimetr + 1)), counter) Then
              ' The delimiter itself is dropped along with the digits. A name that is only the
              ' tail, such as "_3.txt", leaves fileN empty, and the first candidate is "(3).txt".
              fileN = fileN.Substring(0, lastDelimetr)
            End If
          Catch
          End Try
        Else
          ' Each later pass moves to the next number. With "a.txt" and "a(1).txt" both present,
          ' the passes try "a(1).txt" and then "a(2).txt", which is returned if free. Gaps are not
          ' reused: if only "a(2).txt" is missing, "a(1).txt" existing still leads to it.
          counter += 1
        End If

        ' Each candidate is built from the fixed fileN, not from the previous candidate, so
        ' suffixes never stack: "a(1)", "a(2)", never "a(1)(2)". fileN and fileE are passed as
        ' format arguments, so a "{" or "}" in the name is kept as it is.
        Dim fname As String = String.Format("{0}({1}){2}", fileN, counter, fileE)
        ' fname never starts with a separator and is not rooted, so it passes CombineRelativePath
        ' unchanged. When basePath has no folder part, fileParent is empty and the candidate is
        ' the bare file name.
        destinationFile = CombineRelativePath(fileParent, fname)
      End While
    End If

    ' The returned path is either basePath itself or the first candidate File.Exists reported as
    ' absent. In the trimmed case, that candidate can carry the parsed number rather than one
    ' above it.
    Return destinationFile
  End Function

  ''' <summary>
  ''' The function is a thin entry point that always disables trimming. Names ending in "_N" or " N"
  ''' keep their tail and gain a bracketed counter after it.
  ''' </summary>
  Public Shared Function GetNextUniqueFilePath(basePath As String) As String
    ' This numbers without trimming. If "a.txt" is taken the result is "a(1).txt", then
    ' "a(2).txt". An existing numeric tail is kept: "a_3.txt" gives "a_3(1).txt".
    Return GetUniqueFilePath(basePath, False)
  End Function

  ''' <summary>
  ''' Getting directory name
  ''' </summary>
  Public Shared Function GetUniqueDirectoryPath(basePath As String) As String
    ' The counter starts at 1, so the first numbered folder is "(1)". If basePath does not exist,
    ' it is returned untouched, with any trailing separator included. Only Directory.Exists is
    ' checked, so a file with the candidate name does not stop the loop.
    Dim counter As Integer = 1
    ' The candidate starts as basePath, so a folder that does not exist is returned without
    ' change. A null basePath also passes through, because Directory.Exists returns False for
    ' Nothing.
    Dim destinationFolder As String = basePath

    ' Each candidate is checked for existence before it is accepted. The loop therefore ends on
    ' the first free number, and nothing is created.
    While Directory.Exists(destinationFolder)
      ' Only trailing backslashes are trimmed before the suffix, so "C:\Docs\" gives "C:\Docs(1)",
      ' then "C:\Docs(2)". A trailing "/" stays, and the suffix goes after it. Each candidate
      ' starts again from basePath, which is passed as a format argument, so a brace in it is kept.
      Dim fName As String = String.Format("{0}({1})", basePath.TrimEnd("\"c), counter)
      ' The candidate replaces the previous one outright, so suffixes do not accumulate. "C:\Docs"
      ' with "C:\Docs(1)" taken goes straight to "C:\Docs(2)".
      destinationFolder = fName
      ' The counter advances after the candidate is built. The value used for the returned path is
      ' therefore one less than the counter when the loop exits.
      counter += 1
    End While

    ' The return is basePath or the first free numbered sibling. It is not guaranteed to stay
    ' free, since another process may create it before the caller does.
    Return destinationFolder
  End Function

  ''' <summary>
  ''' Clean invalid chars from file path 
  ''' </summary>
  Public Shared Function SanitizeFileName(filename As String) As String
    ' GetInvalidFileNameChars includes "\", "/" and ":", so a full path is flattened into a single
    ' name: "C:\a\b.txt" becomes "C##a#b.txt". Characters are replaced, not removed, so the length
    ' changes only through trimming.
    For Each c In Path.GetInvalidFileNameChars()
      ' Trim runs on every pass, so leading and trailing whitespace is removed even when no
      ' invalid character is present. A name made only of spaces comes back empty. A null filename
      ' throws NullReferenceException.
      filename = filename.Replace(c, "#"c).Trim()
    Next

    ' Every invalid character has become "#" and the ends are trimmed. For example, " a?b " comes
    ' back as "a#b". Only the characters in Path.GetInvalidFileNameChars are touched; reserved
    ' device names and trailing dots pass through unchanged.
    Return filename
  End Function

  ''' <summary>
  ''' Връща стойност дали файла е изтрит.
  ''' </summary>
  ''' <param name="filePath">Пълен път на файл</param>
  ''' <returns>Връща true ако файла е изтрит</returns>
  Public Shared Function TryDeleteFile(filePath As String) As Boolean
    ' The method returns False both when the file is not there and when deletion fails, and only
    ' the failure is logged. File.Exists is false for a folder path, so folders are never deleted
    ' here.
    If IO.File.Exists(filePath) Then
      ' The existence check and the delete are separate steps. Between them the file can vanish or
      ' appear, and the result reflects only what File.Delete does afterwards.
      Try
        ' File.Delete does not throw for a file that no longer exists. If another process removes
        ' the file after the check, the method still reports True.
        IO.File.Delete(filePath)
        ' True means File.Delete completed without an exception. It is not proof that this call is
        ' what removed the file.
        Return True
      Catch ex As Exception
        ' Any exception from File.Delete, such as a locked, read-only or denied file, is logged
        ' and not rethrown. The caller sees only False.
        AppLogger.Logger.LogMessage(TelvoTra.Utils.Log.LogLevels.llError, "Файл {0} не може да бъде изтрит : {1}", filePath, ex)
      End Try
    End If

    ' This is reached both when the path was not a file and when deletion threw. The two cases
    ' differ only in whether an error entry was logged.
    Return False
  End Function

  ''' <summary>
  ''' The stamp sits between fileName and extension with an underscore before it. A fileName that
  ''' contains separators therefore places the file in a subfolder of dirPath, and a rooted fileName
  ''' replaces dirPath inside Path.Combine. Neither dirPath nor that subfolder is created here. The
  ''' result only names a path that did not exist at the moment of the check.
  ''' </summary>
  Public Shared Function CreateTimestampedFilePath(dirPath As String, fileName As String, extension As String) As String
    ' extension is appended right after the stamp, so it must carry its own dot: ("C:\Out",
    ' "scan", ".pdf") gives "C:\Out\scan_<ticks in hex>.pdf". Now.Ticks counts 100 ns steps of
    ' local time. In lower-case hex that is 15 digits for present-day dates. Now advances in
    ' coarse steps, and the clock can be set back, so two calls can produce the same stamp.
    ' GetNextUniqueFilePath then adds "(1)". Because it does not trim, the hex tail is never
    ' parsed as a counter.
    Return GetNextUniqueFilePath(System.IO.Path.Combine(dirPath, String.Format("{0}_{1}{2}", fileName, Now.Ticks.ToString("x"), extension)))
  End Function

End Class
