' Collects an improvement request (category, subject, optional contact, message and optional error
' diagnostics) and hands it to the injected submit delegate instead of writing anything itself.
' The diagnostics checkbox controls a hidden text field that shows exactly what will be attached.
' When saving, the form builds a FeedbackDraft from the fields, awaits submit and keeps the
' returned key as ReceiptId.
Imports RentalManager.Core.Licensing

Namespace Forms

    ''' <summary>사용자 개선 요청 작성 폼 (v0.4.0). 제출 자체는 호출자가 주입한 delegate 로 수행(서버 호출).
    ''' 본 폼은 DB 를 직접 만지지 않는다(경계).</summary>
    Public NotInheritable Class FeedbackForm
        Inherits EditFormBase

        ''' <summary>
        ''' Assigned only after submit completes; until then it stays 0.
        ''' </summary>
        Private _receipt As Long

        ''' <summary>성공 시 서버가 돌려준 feedback 키(영수증). 실패/취소면 0.</summary>
        Public ReadOnly Property ReceiptId As Long
            Get
                Return _receipt
            End Get
        End Property

        ''' <param name="submit">수집된 초안 → 서버 INSERT, 새 feedback 키 반환(SubmitFeedbackAsync).</param>
        ''' <param name="diagnostics">사용자가 옵트인 시 첨부할 최근 오류 진단(없으면 Nothing).</param>
        Public Sub New(submit As Func(Of FeedbackDraft, Task(Of Long)), diagnostics As Func(Of String))
            MyBase.New("개선 요청", "사용 중 불편한 점이나 필요한 기능을 알려주세요. 로그인한 계정으로 접수됩니다.", "개선요청 접수")
            ' Only submit is required; diagnostics may be Nothing, which leaves the attachment
            ' empty.
            If submit Is Nothing Then Throw New ArgumentNullException(NameOf(submit))

            ClientSize = New Size(740, 830)

            Dim ddCategory = AddChoice("분류",
                {"기능 개선", "사용 불편", "오류 제보", "외부연동", "기타"}.Select(Function(x) New UI.OptionItem(x, x)),
                "기능 개선")

            Dim txSubject = AddText("제목", "", 200, False, False, False)
            Dim txContact = AddText("회신 연락처 (선택)", "", 200, False, False, False)
            SetHint(txContact, "답변을 받을 이메일이나 연락처를 입력하세요.")

            Dim txMessage = AddText("내용 *", "", 10000, True, False, False)
            ' The height is set on the text box's parent container so the multiline message gets
            ' more room.
            txMessage.Parent.Height = 180
            SetHint(txMessage, "비밀번호·인증키·고객 개인정보를 입력하지 마세요. 최대 10,000자")

            Dim chkDiag = AddCheck("최근 오류 정보 첨부 (선택)", False)
            SetHint(chkDiag, "오늘의 오류 시각·종류·코드만 첨부합니다. 체크하면 보낼 내용을 확인할 수 있습니다.")
            Dim txDiag = AddText("첨부할 오류 정보", "",
                3000, True, False, True)
            ' Hidden to match the checkbox's unchecked default.
            SetFieldVisible(txDiag, False)
            AddHandler chkDiag.CheckedChanged,
                Sub()
                    ' Diagnostics are fetched fresh on every check. Unchecking clears the text, so
                    ' Diagnostics is empty whenever IncludeDiagnostics is False.
                    txDiag.Text = If(chkDiag.Checked AndAlso diagnostics IsNot Nothing, diagnostics(), "")
                    SetFieldVisible(txDiag, chkDiag.Checked)
                End Sub

            SaveAsyncAction = Async Function() As Task
                                  Dim draft = New FeedbackDraft() With {
                                      .Category = ChoiceKey(ddCategory),
                                      .Subject = txSubject.Text,
                                      .Contact = txContact.Text,
                                      .Message = txMessage.Text,
                                      .ProgramVersion = Application.ProductVersion,
                                      .IncludeDiagnostics = chkDiag.Checked,
                                      .Diagnostics = txDiag.Text
                                  }
                                  ' If submit throws, _receipt keeps its earlier value.
                                  _receipt = Await submit(draft)
                              End Function
        End Sub

    End Class

End Namespace
